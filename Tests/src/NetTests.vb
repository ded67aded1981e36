Imports System.Xml.Linq
Imports PNML
Imports PNMLManagers

Public Class NetTests

  ''' <summary>
  ''' No namespace; pages nested two deep; r2 refers to r1, which refers to a; rt refers to t.
  ''' </summary>
  Private Shared ReadOnly doc As PNMLDocument = PNMLIO.PNMLIO.Import(
    <pnml><net id="n">
      <place id="a"/>
      <transition id="t"/>
      <page id="g1">
        <place id="b"/>
        <page id="g2"><place id="c"/><referencePlace id="r1" ref="a"/><referenceTransition id="rt" ref="t"/></page>
        <referencePlace id="r2" ref="r1"/>
      </page>
      <transition id="u">
        <toolspecific tool="Other" version="2.0"><caseSensitive/></toolspecific>
        <toolspecific tool="Pnml2Any" version="1.0"><caseSensitive/></toolspecific>
      </transition>
      <arc id="x1" source="a" target="t"><inscription><text>2</text></inscription></arc>
      <arc id="x2" source="r2" target="rt"><inscription><text>3</text></inscription></arc>
      <arc id="x3" source="t" target="c"/>
    </net></pnml>.CreateReader, Nothing)

  <Fact>
  Public Sub PlacesAndTransitionsOfEveryPageInDocumentOrder()
    ' c sits two pages deep yet is listed, so reading descends into every nested page.
    Assert.Equal({"a", "b", "c"}, doc.place.Select(Function(p) p.Id))
    Assert.Equal({"t", "u"}, doc.trans.Select(Function(t) t.Id))
    ' Only the net's direct children appear: b, c and the reference nodes stay inside g1.
    Assert.Equal({"a", "t", "g1", "u", "x1", "x2", "x3"}, doc.ContentAsSelection.Select(Function(o) o.Id))
  End Sub

  <Fact>
  Public Sub BagsSumWeightsAndFollowReferences()
    Dim t As PNMLTransition = doc.trans(0)
    ' t consumes 2 from a by x1 and 3 more by x2, whose ends r2 and rt lead through r1 to a and to
    ' t, so a counts 5. x3 has no inscription, so c counts 1.
    Assert.Equal({5, 0, 0}, doc.place.Select(Function(p) t.PreDerefBag.Count(p)))
    Assert.Equal({0, 0, 1}, doc.place.Select(Function(p) t.PostDerefBag.Count(p)))
    ' u has no arcs, so every count is 0.
    Assert.Equal(0, doc.trans(1).PreDerefBag.Count(doc.place(0)))
  End Sub

  <Fact>
  Public Sub EditorKeepsOtherToolsAndRefusesUnknownOperations()
    Dim manager As New PNMLRecursiveNetManager(New PNMLEditor)
    manager.Apply("change to case insensitive", doc.ContentAsSelection)
    ' u keeps both toolspecific children: one names another tool, and the other has version 1.0
    ' rather than Installation's 2.0.
    Assert.Equal(2, doc.trans(1).Xml.ChildNodes.Count)
    Dim e As Exception = Assert.ThrowsAny(Of Exception)(Sub() manager.Apply("nonsense", doc.ContentAsSelection))
    Assert.Contains("nonsense", e.Message)
  End Sub

  <Fact>
  Public Sub ImportAppliesItsFilterFoundBesideTheProgram()
    Dim nets As XElement = <nets><net id="n"><place id="p"/></net></nets>
    ' Without the filter, Import throws on the nets root, so finding the single place p shows that
    ' the filter produced a pnml root.
    Dim filter As New PNMLUtilities.XsltXmlFilter("data\wrap.xslt")
    Assert.Equal("p", PNMLIO.PNMLIO.Import(nets.CreateReader, filter).place.Single.Id)
    Assert.Throws(Of XmlException)(Sub() PNMLIO.PNMLIO.Import(nets.CreateReader, Nothing))
  End Sub

End Class
