''' <summary>
''' Loads an XSLT stylesheet once at construction and applies it to each input reader, returning the
''' output held in memory.
''' </summary>
Public Class Xslt2AnyFilter
    Implements IXML2TextFilter

    Private _xsltProc As New System.Xml.Xsl.XslCompiledTransform

    Public Sub New(ByVal xsltUrl As String)
        _xsltProc.Load(Installation.FullPathToFile(xsltUrl))
    End Sub

    Public Function Xml2Any(ByVal rdr As System.Xml.XmlReader) As System.IO.BinaryReader Implements IXML2TextFilter.Xml2Any
        Dim memStrm As System.IO.MemoryStream = New System.IO.MemoryStream
        _xsltProc.Transform(New System.Xml.XPath.XPathDocument(rdr),
                            System.Xml.XmlWriter.Create(memStrm, _xsltProc.OutputSettings))
        ' The transform leaves the position at the end, so rewinding lets the returned reader
        ' start at the output's first byte.
        memStrm.Position = 0
        Return New System.IO.BinaryReader(memStrm)

    End Function
End Class
