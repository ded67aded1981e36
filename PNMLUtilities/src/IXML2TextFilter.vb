''' <summary>
''' Converts XML read from an XmlReader into a binary reader over the result.
''' </summary>
Public Interface IXML2TextFilter
    Function Xml2Any(ByVal rdr As System.Xml.XmlReader) As System.IO.BinaryReader
End Interface
