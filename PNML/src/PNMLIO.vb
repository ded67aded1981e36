Imports System.IO
Imports PNML
Imports PNML.Collections
Imports PNMLUtilities

Namespace PNMLIO

  ''' <summary>
  ''' Reads and writes PNML documents, and writes them for LoLA.
  ''' </summary>
  Public Class PNMLIO

    ''' <summary>
    ''' Reads a PNML document; the filter, when given, translates the reader first. A root element
    ''' other than pnml, in any namespace, fails.
    ''' </summary>
    Public Shared Function Import(ByVal rdr As XmlReader, ByVal filter As IXMLFilter) As PNMLDocument
      If filter IsNot Nothing Then rdr = filter.Translate(rdr)
      Dim xml As New XmlDocument
      xml.Load(rdr)
      If xml.DocumentElement.LocalName <> "pnml" Then
        Throw New XmlException("the root element is " & xml.DocumentElement.Name & ", not pnml")
      End If
      Return New PNMLDocument(xml)
    End Function

    ''' <summary>
    ''' Writes the document as it was read, with its edits; the filter, when given, translates it
    ''' first. The writer is flushed, not closed.
    ''' </summary>
    Public Shared Sub Export(ByVal doc As PNMLDocument, ByVal writer As XmlWriter, ByVal filter As IXMLFilter)
      Dim rdr As XmlReader = New XmlNodeReader(doc.Xml)
      If filter IsNot Nothing Then rdr = filter.Translate(rdr)
      writer.WriteNode(rdr, True)
      writer.Flush()
    End Sub

    ''' <summary>
    ''' Writes the net in LoLA's syntax, with the ids as names: the places, the marked places and
    ''' each transition with the places it consumes from and produces on.
    ''' </summary>
    Public Shared Sub exportToLola(ByVal doc As PNMLDocument, ByVal writer As TextWriter)
      writer.WriteLine("PLACE " & String.Join(", ", doc.place.Select(Function(p) p.Id)) & ";")
      writer.WriteLine()
      writer.WriteLine("MARKING " & String.Join(", ", From p In doc.place Where p.Marking.Count > 0 Select p.Id & ": " & p.Marking.Count) & ";")
      For Each t As PNMLTransition In doc.trans
        writer.WriteLine()
        writer.WriteLine("TRANSITION " & t.Id)
        writer.WriteLine("CONSUME " & lolaPlaces(doc, t.PreDerefBag) & ";")
        writer.WriteLine("PRODUCE " & lolaPlaces(doc, t.PostDerefBag) & ";")
      Next
      writer.Flush()
    End Sub

    Private Shared Function lolaPlaces(ByVal doc As PNMLDocument, ByVal bag As IPNMLPlaceBagRO) As String
      Return String.Join(", ", From p In doc.place Where bag.Count(p) > 0 Select p.Id & ": " & bag.Count(p))
    End Function

  End Class

End Namespace
