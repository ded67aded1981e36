''' <summary>
''' Reuses the inherited stylesheet transform and rereads its in-memory output as XML, so
''' transformed documents can feed further XML processing.
''' </summary>
Public Class XsltXmlFilter
    Inherits Xslt2AnyFilter
    Implements IXMLFilter

    Public Function Translate(ByVal rdr As System.Xml.XmlReader) As System.Xml.XmlReader Implements IXMLFilter.Translate
        Return New System.Xml.XmlTextReader(Xml2Any(rdr).BaseStream)
    End Function

    Sub New(ByVal xsltUrl As String)
        MyBase.New(xsltUrl)
    End Sub
End Class
