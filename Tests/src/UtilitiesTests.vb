Imports PNMLUtilities

Public Class UtilitiesTests

  ''' <summary>
  ''' A state that the undo managers save and restore.
  ''' </summary>
  Private Class State
    Implements IRestorable
    Public Value As Integer
    Public Function Backup() As Object Implements IRestorable.Backup
      Return Value
    End Function
    ''' <summary>
    ''' Restore takes back the boxed Integer that Backup returned.
    ''' </summary>
    Public Sub Restore(ByVal backup As Object) Implements IRestorable.Restore
      Value = CInt(backup)
    End Sub
  End Class

  <Fact>
  Public Sub ObserversHearRealChangesOnly()
    Dim heard As Integer = 0
    Dim int As New IntegerObservable(0)
    int.AddObserver(Sub() heard += 1)
    ' The second assignment of 5 changes nothing, so heard stays at 1.
    int.Value = 5
    int.Value = 5
    Assert.Equal(1, heard)
    ' The clone, taken before IsDefined is cleared, keeps 5; the original then reads 0 and counts
    ' a second notification.
    Dim copy As IIntegerObservable = int.Clone
    int.IsDefined = False
    Assert.Equal({2, 0, 5}, {heard, int.Value, copy.Value})
    Dim bool As New BooleanObservable(False)
    bool.AddObserver(Sub() heard += 1)
    bool.Value = True
    bool.Value = True
    Dim dbl As New DoubleObservable(0)
    dbl.AddObserver(Sub() heard += 1)
    dbl.Value = 1.5
    dbl.Value = 1.5
    ' The Boolean and Double observables each add one notification, bringing heard to 4.
    Assert.Equal({4, 1.5}, {heard, dbl.Clone.Value})
  End Sub

  <Fact>
  Public Sub LtdDoubleObservableClamps()
    Dim ltd As New LtdDoubleObservable(New DoubleObservable(5), 0, 1)
    ' The start value 5 lies above the upper limit 1 and reads as 1; -2 reads as the lower limit
    ' 0.
    Assert.Equal(1.0, ltd.Value)
    ltd.Value = -2
    Assert.Equal(0.0, ltd.Clone.Value)
  End Sub

  <Fact>
  Public Sub GammaDrawsAroundItsMean()
    Dim gamma As New GammaDistribution With {.Mean = 6, .Deviation = 3}
    ' The expected values fit shape (6 / 3)² = 4 and scale 6 / 4 = 1.5, which give mean 4 × 1.5 =
    ' 6 and deviation √4 × 1.5 = 3.
    Assert.Equal({4.0, 1.5}, {gamma.NrExponentialDraws, gamma.ExponentialMean})
    Dim draws As Double() = Enumerable.Range(0, 4000).Select(Function(i) gamma.Random(New SeedableUniform01RandomGenerator(i))).ToArray
    ' With deviation 3, the mean of 4000 draws has a standard error near 3 / √4000 ≈ 0.047, so the
    ' range allows about four of them.
    Assert.InRange(draws.Average, 5.8, 6.2)
    ' Two generators with the same seed must yield the same five draws.
    Dim seeded As New SeedableUniform01RandomGenerator(7), again As New SeedableUniform01RandomGenerator(7)
    Assert.Equal(Enumerable.Range(0, 5).Select(Function(i) gamma.Random(seeded)).ToArray,
                 Enumerable.Range(0, 5).Select(Function(i) gamma.Random(again)).ToArray)
    gamma.Deviation = 0
    ' With deviation 0, a draw is expected to be exactly the mean, even from a
    ' Uniform01RandomGenerator.
    Assert.Equal(6.0, gamma.Random(New Uniform01RandomGenerator))
    Dim erlang As New ErlangDistribution With {.NrExponentialDraws = 2.5}
    ' 2.5 becomes 2 and 3.5 becomes 4, the pattern of rounding halves to the even integer.
    Assert.Equal(2.0, erlang.NrExponentialDraws)
    erlang.NrExponentialDraws = 3.5
    Assert.Equal(4.0, erlang.NrExponentialDraws)
  End Sub

  <Fact>
  Public Sub UndoManagerRestoresTheRightStates()
    Dim state As New State
    Dim um As New UndoManager(Function() state)
    ' ToUndo is called before each change, so the saved states are 0 and 1.
    um.ToUndo() : state.Value = 1
    um.ToUndo() : state.Value = 2
    um.Undo()
    Assert.Equal(1, state.Value)
    um.Undo()
    Assert.Equal({0, 0}, {state.Value, If(um.CanUndo, 1, 0)})
    um.Redo()
    Assert.Equal(1, state.Value)
    um.RedoAll()
    Assert.Equal({2, 0}, {state.Value, If(um.CanRedo, 1, 0)})
    um.UndoAll()
    Assert.Equal(0, state.Value)
    um.Clear()
    um.ToUndo() : state.Value = 1
    um.ToUndo() : state.Value = 2
    ' After two saves, UntoUndo followed by one Undo is expected to reach 0, where a plain Undo
    ' from 2 reached 1 above.
    um.UntoUndo()
    um.Undo()
    Assert.Equal(0, state.Value)
  End Sub

  <Fact>
  Public Sub ObservantUndoManagerReportsFlagsAndRestores()
    Dim state As New State, flags As Integer = 0, restores As Integer = 0
    Dim um As New ObservantUndoManager(New UndoManager(Function() state), Sub() flags += 1, Sub() restores += 1)
    um.ToUndo() : state.Value = 1
    um.Undo()
    um.Undo()
    ' flags ends at 2 and restores at 1: the second Undo, with nothing left, restores nothing.
    Assert.Equal({0, 2, 1}, {state.Value, flags, restores})
  End Sub

  <Fact>
  Public Sub IdFactoryGoesPastTheIntegerRange()
    Dim ids As New IdFactory
    Assert.Equal(1L, ids.NextId)
    ' Setting the private counter to Integer.MaxValue by reflection shows that the next id,
    ' 2147483648, comes from Long arithmetic; NextId resets only at Long.MaxValue.
    GetType(IdFactory).GetField("_id", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(ids, CLng(Integer.MaxValue))
    Assert.Equal(Integer.MaxValue + 1L, ids.NextId)
  End Sub

  <Fact>
  Public Sub StringToStringCollectionAddsWithoutReplacing()
    Dim map As New StringToStringCollection
    map.Add("a", New Specialized.StringCollection From {"x", "y"})
    ' A second Add to key a keeps x,y and drops z, while the indexer sets b.
    map.Add("a", New Specialized.StringCollection From {"z"})
    map("b") = New Specialized.StringCollection From {"z"}
    Assert.Equal("{StringToStringCollection}" & Environment.NewLine & "*) a - x,y" & Environment.NewLine & "*) b - z" & Environment.NewLine,
                 map.toString)
    Assert.Null(map("c"))
  End Sub

  <Fact>
  Public Sub XmlHelpersReadRootNamespaces()
    Dim xdoc As New XmlDocument
    xdoc.LoadXml("<r xmlns='urn:d' xmlns:p='urn:p'><p:x/></r>")
    Dim nsm As XmlNamespaceManager = RootNamespaceManager(xdoc)
    ' The root's default namespace maps to the empty prefix, p maps both ways, and an unknown
    ' prefix maps to Nothing.
    Assert.Equal({"urn:d", "urn:p", "p", Nothing}, {nsm.LookupNamespace(""), nsm.LookupNamespace("p"), nsm.LookupPrefix("urn:p"), nsm.LookupNamespace("q")})
    Assert.Equal(1, xdoc.SelectNodes("//p:x", nsm).Count)
    Dim rdr As XmlReader = TextReaderFromReader(New XmlNodeReader(xdoc))
    rdr.MoveToContent()
    Assert.Equal("r", rdr.LocalName)
  End Sub

  <Fact>
  Public Sub InstallationFindsFilesBesideTheProgram()
    Assert.True(File.Exists(FullPathToFile("Cpn\pnml2cpn.xslt")))
    Assert.True(Directory.Exists(FullPathToDirectory("data")))
    Assert.Throws(Of InstallationException)(Sub() FullPathToFile("no such file"))
    ' 2.0 is the toolspecific version in the sample net of the converter tests.
    Assert.Equal("2.0", Installation.Version)
  End Sub

End Class
