Imports PNML
Imports PNMLUtilities

Namespace PNMLManagers

  ''' <summary>
  ''' Applies an editor's operation to a selection, then to the content of each page in it, and
  ''' so on down the nested pages.
  ''' </summary>
  Public Class PNMLRecursiveNetManager

    Public Sub New(ByVal editor As PNMLEditor)
      _editor = editor
    End Sub

    Public Sub Apply(ByVal operation As String, ByVal selection As List(Of PNMLObject))
      _editor.Apply(operation, selection)
      For Each page As PNMLPage In selection.OfType(Of PNMLPage)()
        Apply(operation, page.Content)
      Next
    End Sub

    Private _editor As PNMLEditor

  End Class

  ''' <summary>
  ''' Edits the objects of a selection with an operation known by its name.
  ''' </summary>
  Public Class PNMLEditor

    ''' <summary>
    ''' "change to case insensitive" removes from each transition of the selection the
    ''' toolspecific element of this tool and version that holds caseSensitive. Any other name
    ''' throws.
    ''' </summary>
    Public Sub Apply(ByVal operation As String, ByVal selection As List(Of PNMLObject))
      Select Case operation
        Case "change to case insensitive"
          For Each tr As PNMLTransition In selection.OfType(Of PNMLTransition)()
            For Each tool As XmlElement In tr.Xml.ChildNodes.OfType(Of XmlElement)().ToList()
              If tool.LocalName = "toolspecific" AndAlso tool.GetAttribute("tool") = "Pnml2Any" AndAlso
                 tool.GetAttribute("version") = Installation.Version AndAlso
                 PNMLObject.Child(tool, "caseSensitive") IsNot Nothing Then
                tr.Xml.RemoveChild(tool)
              End If
            Next
          Next
        Case Else
          Throw New ArgumentException("unknown operation '" & operation & "'")
      End Select
    End Sub

  End Class

End Namespace
