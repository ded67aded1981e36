Imports System.Drawing
Imports System.Xml.Linq
Imports PNMLImaging

''' <summary>
''' Runs the built converter as a user does, mono Pnml2Any.exe with options and files, in a folder
''' of its own that holds the sample net as net.pnml.
''' </summary>
Module Converter

  ''' <summary>
  ''' Two places and two transitions; t2, p2 and the reference place rp1 (for p1) are on a nested
  ''' page; both transitions are case-sensitive.
  ''' </summary>
  Public ReadOnly Net As XElement =
    <pnml xmlns="http://www.pnml.org/version-2009/grammar/pnml">
      <net id="n1" type="http://www.pnml.org/version-2009/grammar/ptnet">
        <page id="top">
          <place id="p1"><name><text>ready</text></name>
            <graphics><position x="50" y="60"/></graphics>
            <initialMarking><text>2</text></initialMarking></place>
          <transition id="t1"><name><text>go</text></name>
            <graphics><position x="150" y="60"/></graphics>
            <toolspecific tool="Pnml2Any" version="2.0"><caseSensitive/></toolspecific></transition>
          <arc id="a1" source="p1" target="t1"><inscription><text>2</text></inscription></arc>
          <page id="sub">
            <place id="p2"><name><text>done</text></name><graphics><position x="250" y="160"/></graphics></place>
            <transition id="t2"><name><text>back</text></name>
              <graphics><position x="150" y="160"/></graphics>
              <toolspecific tool="Pnml2Any" version="2.0"><caseSensitive/></toolspecific></transition>
            <referencePlace id="rp1" ref="p1"><graphics><position x="50" y="160"/></graphics></referencePlace>
            <arc id="a3" source="p2" target="t2"/>
            <arc id="a4" source="t2" target="rp1"/>
          </page>
          <arc id="a2" source="t1" target="p2"/>
        </page>
      </net>
    </pnml>

  ''' <summary>
  ''' Each call gets a new folder named by a fresh GUID, holding its own copy of net.pnml, so file
  ''' names in args resolve there and runs share no files. Stdout comes back as raw bytes because
  ''' some output types are images.
  ''' </summary>
  Public Function Run(ByVal args As String, Optional ByVal input As String = Nothing) As (Out As Byte(), Err As String)
    Dim folder As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)
    Directory.CreateDirectory(folder)
    File.WriteAllText(Path.Combine(folder, "net.pnml"), Net.ToString)
    Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Pnml2Any.exe")
    Dim info As New ProcessStartInfo("mono", """" & exe & """ " & args) With {
      .WorkingDirectory = folder, .UseShellExecute = False,
      .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
    Using p As Process = Process.Start(info)
      ' With no input, Write of Nothing sends nothing; closing stdin then gives the converter end
      ' of input, which the cases that read stdin rely on.
      p.StandardInput.Write(input)
      p.StandardInput.Close()
      Dim out As New MemoryStream
      ' The base stream is copied rather than read as text, so PNG and EMF bytes reach the tests
      ' unchanged.
      p.StandardOutput.BaseStream.CopyTo(out)
      Dim err As String = p.StandardError.ReadToEnd
      p.WaitForExit()
      Return (out.ToArray, err)
    End Using
  End Function

  ''' <summary>
  ''' Expected strings are written with vbLf only, so CRLF from the converter is folded to LF before
  ''' comparing.
  ''' </summary>
  Public Function Text(ByVal bytes As Byte()) As String
    Return Encoding.UTF8.GetString(bytes).Replace(vbCrLf, vbLf)
  End Function

  Public Function Xml(ByVal bytes As Byte()) As XDocument
    Using stream As New MemoryStream(bytes)
      Return XDocument.Load(stream)
    End Using
  End Function

End Module

Public Class ConverterTests

  <Fact>
  Public Sub PnmlIsWrittenBackWithNothingLost()
    ' DeepEquals compares names, namespaces, attributes and text, so the toolspecific elements and
    ' the nested page must come back exactly as in Net.
    Dim res = Run("-type=pnml net.pnml")
    Assert.Equal("", res.Err)
    Assert.True(XNode.DeepEquals(Net, Xml(res.Out).Root))
  End Sub

  <Fact>
  Public Sub PimHasTheMarkingAndBothMatrices()
    ' Trace for the sample net: places p1, p2 give the marking 2 0. t1 takes 2 from p1 by a1 and
    ' t2 takes 1 from p2 by a3, so the inputs are 2 0 and 0 1. t1 puts 1 on p2 by a2 and t2 puts 1
    ' on p1 through rp1, so the outputs are 0 1 and 1 0.
    Dim pim As String = Text(Run("-type=pim net.pnml").Out)
    Assert.StartsWith("PIM 1.0" & vbLf, pim)
    Assert.Contains("# number of places:" & vbLf & "2" & vbLf & vbLf & "# number of transitions:" & vbLf & "2" & vbLf, pim)
    Assert.EndsWith("# initial marking:" & vbLf & "2 0 " & vbLf & vbLf &
                    "# inputs, one line per transition:" & vbLf & "2 0 " & vbLf & "0 1 " & vbLf & vbLf &
                    "# outputs, one line per transition:" & vbLf & "0 1 " & vbLf & "1 0 " & vbLf, pim)
    ' Main hands every file to the same converter and Console.Out, so the second file prints too.
    Dim out As New StringWriter, savedOut As TextWriter = Console.Out, savedIn As TextReader = Console.In
    ' Console is swapped for the in-process calls; the Finally restores both streams even when a
    ' conversion throws, so later tests write to the real console.
    Console.SetOut(out)
    Try
      For Each input As String In {Net.ToString, Net.ToString}
        Console.SetIn(New StringReader(input))
        Pnml2Any.PnmlConverter.Outputting("pim").ConvertedStdinToStdout()
      Next
    Finally
      Console.SetOut(savedOut)
      Console.SetIn(savedIn)
    End Try
    ' Two identical inputs must give two identical outputs, so the first conversion leaves nothing
    ' behind that changes the second.
    Assert.Equal(pim & pim, out.ToString.Replace(vbCrLf, vbLf))
  End Sub

  <Fact>
  Public Sub CpnCarriesEachPlaceTransitionAndArc()
    Dim cpn As XDocument = Xml(Run("-type=cpn net.pnml").Out)
    Assert.Equal("6", cpn.Root.Element("generator").@format)
    Dim page As XElement = cpn.Root.Element("cpnet").Element("page")
    Assert.Equal({"ready", "done"}, page.Elements("place").Select(Function(p) p.Element("text").Value))
    Assert.Equal("2`()", page.Elements("place").First.Element("initmark").Value)
    Assert.Equal({"go", "back"}, page.Elements("trans").Select(Function(t) t.Element("text").Value))
    ' The arcs are expected as a1, a3, a4, a2, because the nested page's arcs come before a2,
    ' which follows that page. a4 ends at rp1 yet names p1, and each annotation is the arc weight:
    ' 2 for a1, and 1 where no inscription is given.
    Assert.Equal({"PtoT t1 p1 2`()", "PtoT t2 p2 1`()", "TtoP t2 p1 1`()", "TtoP t1 p2 1`()"},
                 page.Elements("arc").Select(Function(a) a.@orientation & " " & a.<transend>.@idref & " " & a.<placeend>.@idref & " " & a.Element("annot").Value))
  End Sub

  <Fact>
  Public Sub LolaListsPlacesMarkingAndTransitions()
    ' MARKING lists only p1, as p2 holds no tokens. CONSUME p1: 2 comes from the inscription of
    ' a1, and t2 produces on p1 because its arc to rp1 is followed to p1.
    Assert.Equal("PLACE p1, p2;" & vbLf & vbLf & "MARKING p1: 2;" & vbLf & vbLf &
                 "TRANSITION t1" & vbLf & "CONSUME p1: 2;" & vbLf & "PRODUCE p2: 1;" & vbLf & vbLf &
                 "TRANSITION t2" & vbLf & "CONSUME p2: 1;" & vbLf & "PRODUCE p1: 1;" & vbLf,
                 Text(Run("-type=lola net.pnml").Out))
  End Sub

  <Fact>
  Public Sub PngShowsTheNetOnWhite()
    Using image As New Bitmap(New MemoryStream(Run("-type=png net.pnml").Out))
      ' Nodes from x 50 to 250 and y 60 to 160, with a margin of 40 around them.
      Assert.Equal(New Size(280, 180), image.Size)
      ' Pixel (0, 0) lies in the margin, so it shows the background, which must be opaque white.
      Assert.Equal(Color.White.ToArgb, image.GetPixel(0, 0).ToArgb)
      ' p1 stands at (40, 40): its circle and its two tokens are drawn there.
      Dim dark As Integer = 0
      ' The 41 by 41 window around (40, 40) covers p1's circle of radius 15. At least 40 dark
      ' pixels mean something is drawn there; at most 800 of the 1681 mean it is not all dark.
      For x As Integer = 20 To 60
        For y As Integer = 20 To 60
          If image.GetPixel(x, y).GetBrightness < 0.5 Then dark += 1
        Next
      Next
      Assert.InRange(dark, 40, 800)
    End Using
  End Sub

  <Fact>
  Public Sub EmfHasTheBitmapsFrameAndRuns()
    ' At zoom 2 the 280 by 180 area becomes 560 by 360, and the metafile frame must match that
    ' bitmap size.
    Dim doc As PNML.PNMLDocument = PNMLIO.PNMLIO.Import(Net.CreateReader, Nothing)
    Dim frame As Rectangle = Imager.MetaFileWithNet(doc, False, 2.0F).GetMetafileHeader.Bounds
    Assert.Equal(Imager.BitmapWithNet(doc, False, 2.0F).Size, frame.Size)
    Assert.Equal("", Run("-type=emf net.pnml").Err)
  End Sub

  <Fact>
  Public Sub UnknownImageTypeIsAFatalError()
    ' An unknown image type must write nothing to stdout and fail with a message naming the
    ' extension as '.xyz'.
    Dim res = Run("-type=xyz net.pnml")
    Assert.Empty(res.Out)
    Assert.StartsWith("Fatal error: ", res.Err)
    Assert.Contains(".xyz", res.Err)
  End Sub

  <Fact>
  Public Sub MakeCaselessClearsEveryPageAndKeepsTheRest()
    ' Both transitions carry a Pnml2Any toolspecific of version 2.0, the version Installation
    ' reports. t2 sits on the nested page, so every toolspecific is gone only if the operation
    ' reaches nested pages.
    Dim expected As New XElement(Net)
    expected.Descendants(expected.Name.Namespace + "toolspecific").Remove()
    Dim res = Run("-operation=make_caseless net.pnml")
    Assert.True(XNode.DeepEquals(expected, Xml(res.Out).Root))
    ' An unknown operation gives only a warning, and the output must then be the unchanged net.
    res = Run("-operation=nonsense net.pnml")
    Assert.Contains("Warning: problems applying the operation 'nonsense'", res.Err)
    Assert.True(XNode.DeepEquals(Net, Xml(res.Out).Root))
  End Sub

  <Fact>
  Public Sub CommandLine()
    Dim lola As String = Text(Run("-type=lola net.pnml").Out)
    ' An unknown option prints the usage text and converts nothing.
    Dim res = Run("-type=lola -x net.pnml")
    Assert.StartsWith("Usage: Pnml2Any ", Text(res.Out))
    Assert.DoesNotContain("PLACE", Text(res.Out))
    ' A missing file is warned about and skipped; the next file converts as if it were given
    ' alone.
    res = Run("-type=lola missing.pnml net.pnml")
    Assert.Equal("Warning: file 'missing.pnml' does not exist, ignored", res.Err.Trim)
    Assert.Equal(lola, Text(res.Out))
    ' Without a file argument, the net is read from stdin.
    Assert.Equal(lola, Text(Run("-type=lola", Net.ToString).Out))
    ' Stdin holds a root other than pnml, so reading fails with a fatal error and no output.
    res = Run("", "<net/>")
    Assert.Empty(res.Out)
    Assert.StartsWith("Fatal: problems reading the input: ", res.Err)
  End Sub

  <Fact>
  Public Sub EachConverterNamesItsMimeType()
    Assert.Equal({"text/pnml+xml", "text/pim", "text/cpn6+xml", "text/plain", "image/x-emf", "image/png"},
                 {"pnml", "pim", "cpn", "lola", "emf", "png"}.Select(Function(t) Pnml2Any.PnmlConverter.Outputting(t).MimeType))
  End Sub

End Class
