''' <summary>
''' XML helpers: one copies the reader's current element into a standalone text reader and closes
''' the source. A namespace manager subclass answers lookups only for prefixes found by enumerating
''' itself. RootNamespaceManager fills one from the document root's own namespace and its xmlns:
''' attributes, for use in XPath queries.
''' </summary>
Public Module XML
    Function TextReaderFromReader(ByVal rdr As System.Xml.XmlReader) As System.Xml.XmlTextReader
        rdr.MoveToContent()
        ' ReadOuterXml consumes the whole element as a string, so the new reader is independent
        ' and the source can be closed afterwards.
        TextReaderFromReader = New System.Xml.XmlTextReader(New System.IO.StringReader(rdr.ReadOuterXml))
        rdr.Close()
    End Function

    Public Class FixedNamespaceManager
        Inherits System.Xml.XmlNamespaceManager

        Public Sub New()
            MyBase.New(New System.Xml.NameTable)
        End Sub

        ''' <summary>
        ''' A prefix not found while enumerating the manager gives False without asking the base
        ''' class.
        ''' </summary>
        Public Overrides Function HasNamespace(ByVal pfx As String) As Boolean
            For Each prefix As String In Me
                If prefix = pfx Then Return MyBase.HasNamespace(prefix)
            Next
            Return False
        End Function

        Public Overrides Function LookupNamespace(ByVal pfx As String) As String
            For Each prefix As String In Me
                If prefix = pfx Then Return MyBase.LookupNamespace(prefix)
            Next
            Return Nothing
        End Function
        Public Overrides Function LookupPrefix(ByVal ns As String) As String
            For Each prefix As String In Me
                ' Returns the first enumerated prefix mapped to the URI.
                If MyBase.LookupNamespace(prefix) = ns Then Return prefix
            Next
            Return Nothing
        End Function
    End Class

    Function RootNamespaceManager(ByVal xdoc As System.Xml.XmlDocument) As System.Xml.XmlNamespaceManager
        Dim root As System.Xml.XmlNode = xdoc.DocumentElement
        Static sep() As Char = {":"c}
        Dim nsx As FixedNamespaceManager = New FixedNamespaceManager,
        uri As String = root.NamespaceURI
        ' Registers the root element's own namespace under whatever prefix the root uses for it.
        nsx.AddNamespace(root.GetPrefixOfNamespace(uri), uri)
        For Each attr As System.Xml.XmlAttribute In root.Attributes
            Dim parts() As String = attr.Name.Split(sep)
            ' Only two-part names register a prefix: "xmlns:pnml" splits into {"xmlns","pnml"},
            ' while a bare "xmlns" gives one part and is skipped.
            If parts.Length = 2 AndAlso parts(0) = "xmlns" Then
                nsx.AddNamespace(parts(1), attr.Value)
            End If
        Next
        Return nsx
    End Function

End Module
