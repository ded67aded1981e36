Imports PNML
Imports PNMLIO
Imports PNMLUtilities
Imports PNMLManagers
Imports PNMLImaging

Imports System.Text
Imports System.Xml
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging


''' <summary>
''' Base class of the converters from PNML read on stdin to another format written on stdout
''' </summary>
Public MustInherit Class PnmlConverter
    ''' <summary>
    ''' Selects a default convertor depending on the extension
    ''' </summary>
    ''' <param name="ext"></param>
    ''' <returns></returns>
    Shared Function Outputting(ByVal ext As String) As PnmlConverter
        ' The match is case-sensitive, and Main lowercases the type first. Each Static instance is
        ' created the first time its branch runs and is reused afterwards, so all input files
        ' share one converter object.
        Select Case ext
            Case "pnml"
                Static pnmlOut As New Pnml2PnmlConverter
                Return pnmlOut
            Case "pim"
                Static pimOut As New Pnml2PimConverter
                Return pimOut
            Case "cpn"
                Static cpnOut As New Pnml2Cpn6Converter
                Return cpnOut
            Case "emf"
                Static emfOut As New Pnml2MetafileConverter(MetafileType.EmfPlusOnly)
                Return emfOut
            Case "lola"
                Static lolaOut As New pnml2lolaConverter
                Return lolaOut
            ' Any type not listed above is treated as an image file extension.
            Case Else
                Static bitmapOut As New Pnml2BitmapConverter(ext)
                Return bitmapOut
        End Select
    End Function
    ''' <summary>
    ''' The MIME type of the output
    ''' </summary>
    Public MustOverride ReadOnly Property MimeType() As String
    ''' <summary>
    ''' Writes the document to stdout in the output format
    ''' </summary>
    Protected MustOverride Sub ToStdout(ByVal doc As PNMLDocument)
    Private editOperations As New PNMLRecursiveNetManager(New PNMLEditor)
    Public Sub ConvertedStdinToStdout(Optional ByVal operation As String = Nothing)
        Dim doc As PNMLDocument
        Try
            ' Console.In is read at call time, so Main's SetIn redirection decides the input. If
            ' reading fails, nothing is written for this input.
            doc = PNMLIO.PNMLIO.Import(New XmlTextReader(Console.In), Nothing)
        Catch e As Exception
            Console.Error.WriteLine("Fatal: problems reading the input: " + e.Message)
            Exit Sub
        End Try
        ' Nothing or an empty name skips editing. A failing edit only warns, and the document is
        ' still exported.
        If operation <> "" Then
            Try
                editOperations.Apply(operation, doc.ContentAsSelection)
            Catch e As Exception
                Console.Error.WriteLine("Warning: problems applying the operation '" + operation + "': " + e.Message)
            End Try
        End If
        If Not doc Is Nothing Then
            'if imports go well => export
            ToStdout(doc)
        End If
    End Sub
End Class
''' <summary>
''' converter from PNML to a bitmap image
''' </summary>
''' <remarks></remarks>
Friend Class Pnml2BitmapConverter
    Inherits PnmlConverter
    Dim _extension As String
    Public Sub New(ByVal fileExt As String)
        ' Lowercased once so the format lookup and MimeType use the same key.
        _extension = fileExt.ToLower()
    End Sub
    Protected Overrides Sub ToStdout(ByVal doc As PNML.PNMLDocument)
        Dim BM As Bitmap = Imager.BitmapWithNet(doc, False, 1.0F)
        Dim stdout = Console.OpenStandardOutput
        ' The lookup takes the extension with its dot, e.g. "png" becomes ".png".
        BM.Save(stdout, PNMLImaging.Utilities.ImageFormat("." + _extension))
        stdout.Close()
        BM.Dispose()
    End Sub
    Public Overrides ReadOnly Property MimeType() As String
        Get
            ' PostScript extensions get their own MIME type. Every other extension maps to
            ' image/<ext>, e.g. gif gives image/gif.
            Select Case _extension
                Case "ps", "eps"
                    Return "application/postscript"
                Case Else

                    Return "image/" + _extension
            End Select
        End Get
    End Property
End Class
''' <summary>
''' converter from PNML to an enhanced metafile
''' </summary>
''' <remarks></remarks>
Friend Class Pnml2MetafileConverter
    Inherits PnmlConverter
    Dim _emfType As MetafileType
    Public Sub New(ByVal emfType As MetafileType)
        _emfType = emfType
    End Sub
    Protected Overrides Sub ToStdout(ByVal doc As PNML.PNMLDocument)
        Dim stdout = Console.OpenStandardOutput
        Dim MetaBM As Imaging.Metafile = Imager.MetaFileWithNet(doc, False, 1.0F)
        Dim MS As New IO.MemoryStream
        Dim MetaFileGraphics As Graphics = Nothing
        Dim Hdc As IntPtr
        Dim b As Metafile = Nothing
        Dim g As Graphics = Nothing

        Try
            ' A window handle of zero gives a screen Graphics, used only as the reference device
            ' context for the new metafile.
            MetaFileGraphics = Graphics.FromHwnd(IntPtr.Zero)

            ' Get the device context and create a new MetaFile
            Hdc = MetaFileGraphics.GetHdc
            Try
                ' Recording into the MemoryStream produces the EMF bytes that are later copied to
                ' standard output.
                b = New Metafile(MS, Hdc)
                g = Graphics.FromImage(b)
                g.DrawImage(MetaBM, 0, 0)
            Finally
                ' Disposing ends the recording. The stream holds a complete metafile only after b
                ' is disposed, so this must run before MS is written out.
                g.Dispose()
                b.Dispose()
            End Try
        Finally
            ' Every GetHdc must be paired with ReleaseHdc before the Graphics is disposed.
            MetaFileGraphics.ReleaseHdc(Hdc)
            MetaFileGraphics.Dispose()
        End Try
        MS.Position = 0
        MS.WriteTo(stdout)
        stdout.Close()
    End Sub
    Public Overrides ReadOnly Property MimeType() As String
        Get
            Return "image/x-emf"
        End Get
    End Property
End Class

''' <summary>
''' converter from PNML to PNML
''' </summary>
''' <remarks></remarks>
Public Class Pnml2PnmlConverter
    Inherits PnmlConverter
    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides ReadOnly Property MimeType As String
        Get
            Return "text/pnml+xml"
        End Get
    End Property
    Protected Overrides Sub ToStdout(ByVal doc As PNMLDocument)
        Dim writer As New XmlTextWriter(Console.OpenStandardOutput, Encoding.UTF8)
        ' Formate output for a human interface
        writer.Formatting = Formatting.Indented
        PNMLIO.PNMLIO.Export(doc, writer, Nothing)
        ' Closing flushes the writer and closes the standard output stream.
        writer.Close()
    End Sub
End Class
''' <summary>
''' converter from PNML to CPN6
''' </summary>
''' <remarks></remarks>
Public Class Pnml2Cpn6Converter
    Inherits PnmlConverter
    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides ReadOnly Property MimeType As String
        Get
            Return "text/cpn6+xml"
        End Get
    End Property
    Protected Overrides Sub ToStdout(ByVal doc As PNMLDocument)
        ' The stylesheet filter reads from an XmlReader, so the document is exported to a string
        ' first.
        Dim pnmlText As New StringBuilder
        PNMLIO.PNMLIO.Export(doc, New XmlTextWriter(New StringWriter(pnmlText)), Nothing)
        ' Static, so the stylesheet filter is built on the first call and reused for later
        ' documents.
        Static tr As New PNMLUtilities.Xslt2AnyFilter("Cpn\pnml2cpn.xslt")
        Dim response As BinaryReader = tr.Xml2Any(New XmlTextReader(New StringReader(pnmlText.ToString)))
        Dim w As New BinaryWriter(Console.OpenStandardOutput)
        While (True)
            ' Copies in 2048-byte chunks. ReadBytes returns an empty array only at the end of the
            ' stream.
            Dim bytes As Byte() = response.ReadBytes(2048)
            If bytes.Length = 0 Then Exit While
            w.Write(bytes)
        End While
        w.Close()
    End Sub
End Class
''' <summary>
''' converter from PNML to Pim
''' </summary>
''' <remarks></remarks>
Public Class Pnml2PimConverter
    Inherits PnmlConverter
    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides ReadOnly Property MimeType As String
        Get
            Return "text/pim"
        End Get
    End Property
    Protected Overrides Sub ToStdout(ByVal doc As PNMLDocument)
        ' loop through the Nets seems to be overkill on this projection
        Dim trans As New PNML.Collections.PNMLTransitions
        ' The marking line and every matrix row list places in this one order, so column i always
        ' refers to the same place.
        trans.AddRange(doc.trans)
        Dim places As New PNML.Collections.PNMLPlaces
        places.AddRange(doc.place)
        Dim pw As IO.TextWriter = Console.Out
        pw.WriteLine("PIM 1.0")
        pw.WriteLine("# created with Pnml2Pim, VB.NET version")
        pw.WriteLine()
        pw.WriteLine("# number of places:")
        pw.WriteLine(places.Count)
        pw.WriteLine()
        pw.WriteLine("# number of transitions:")
        pw.WriteLine(trans.Count)
        pw.WriteLine()
        pw.WriteLine("# initial marking:")
        ' write initial marking here
        For Each pl As PNMLPlace In places
            ' Each value is followed by a space, so every line ends with a trailing space.
            pw.Write(pl.Marking.Count & " ")
        Next
        pw.WriteLine()
        pw.WriteLine()
        pw.WriteLine("# inputs, one line per transition:")
        'write inputs
        For Each tn As PNMLTransition In trans
            ' Writes one count per place, with zero where the place is not an input. E.g. a
            ' transition moving one token from the first of two places to the second writes "1 0 "
            ' here and "0 1 " under outputs.
            Dim Pre As PNML.Collections.IPNMLPlaceBagRO = tn.PreDerefBag
            For Each pl As PNMLPlace In places
                pw.Write(Pre.Count(pl) & " ")
            Next
            pw.WriteLine()
        Next
        pw.WriteLine()
        ' write outputs
        pw.WriteLine("# outputs, one line per transition:")
        For Each tn As PNMLTransition In trans
            Dim Post As PNML.Collections.IPNMLPlaceBagRO = tn.PostDerefBag
            For Each pl As PNMLPlace In places
                pw.Write(Post.Count(pl) & " ")
            Next
            pw.WriteLine()
        Next
        ' Flushed, not closed: Console.Out is shared by every file of the run.
        pw.Flush()
    End Sub

End Class
''' <summary>
''' converter from PNML to Lola
''' </summary>
''' <remarks></remarks>
Public Class pnml2lolaConverter
    Inherits PnmlConverter
    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides ReadOnly Property MimeType As String
        Get
            Return "text/plain"
        End Get
    End Property
    Protected Overrides Sub ToStdout(ByVal doc As PNMLDocument)
        Dim pw As IO.TextWriter = Console.Out
        PNMLIO.PNMLIO.exportToLola(doc, pw)
    End Sub
End Class
