''' <summary>
''' Maps one XmlReader to another, yielding the translated document as a new reader.
''' </summary>
Public Interface IXMLFilter
    Function Translate(ByVal rdr As System.Xml.XmlReader) As System.Xml.XmlReader
End Interface
