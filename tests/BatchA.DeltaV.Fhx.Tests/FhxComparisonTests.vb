''' <summary>
''' Checks pairing, ordering and detail differences on two small exports. Against the baseline, the
''' current file renames the generated definition, changes the instance TAG's letter case, and
''' changes header and body properties. It also drops one instance and adds another. The tests cover
''' FhxComparer.Compare's result order, statuses and summaries, and FhxObjectComparer's property and
''' line differences, including an absent side.
''' </summary>
Public Class FhxComparisonTests
    ''' <summary>
    ''' Line numbers in the asserts count from this text's first line: the definition spans 1-4,
    ''' TIC-101 spans 5-14 and OLD-1 spans 15-17.
    ''' </summary>
    Public Const BaselineText As String = "FUNCTION_BLOCK_DEFINITION NAME=""__AAAA__"" CATEGORY=""Library""
{
  PERIOD=1
}
MODULE_INSTANCE TAG=""TIC-101"" PLANT_AREA=""AREA_A"" CATEGORY=""Loops""
{
  DESCRIPTION=""Reactor temperature""
  SCAN_RATE=1
  PERIOD=2
  FUNCTION_BLOCK NAME=""LOOP"" DEFINITION=""__AAAA__""
  {
    MODE=AUTO
  }
}
MODULE_INSTANCE TAG=""OLD-1""
{
}"

    ''' <summary>
    ''' The definition is renamed and the block refers to the new name, so the two definitions pair
    ''' only through "TIC-101/LOOP". tic-101 pairs with TIC-101 because the keys ignore case.
    ''' </summary>
    Public Const CurrentText As String = "FUNCTION_BLOCK_DEFINITION NAME=""__BBBB__"" CATEGORY=""Library""
{
  PERIOD=1
}
MODULE_INSTANCE TAG=""tic-101"" CATEGORY=""Control""
{
  DESCRIPTION=""Reactor temperature""
  PERIOD=2
  FUNCTION_BLOCK NAME=""LOOP"" DEFINITION=""__BBBB__""
  {
    MODE=""<MAN & AUTO>""
  }
  GAIN=2
}
MODULE_INSTANCE TAG=""NEW-1""
{
}"

    Private ReadOnly _baseline As FhxDocument = FhxLoader.Load(FhxFiles.Write(BaselineText))
    Private ReadOnly _current As FhxDocument = FhxLoader.Load(FhxFiles.Write(CurrentText))

    <Fact>
    Public Sub Compare_GivesEachStatusInBaselineThenCurrentOrder()
        Dim results = FhxComparer.Compare(_baseline, _current)

        ' Order follows the baseline, and the definition's identifier is built from the baseline
        ' owner's TAG, hence upper case.
        Assert.Equal({"TIC-101/LOOP", "TIC-101", "OLD-1", "NEW-1"}, results.Select(Function(r) r.Identifier))
        Assert.Equal({FhxComparisonStatus.Unchanged, FhxComparisonStatus.Modified, FhxComparisonStatus.Removed, FhxComparisonStatus.Added}, results.Select(Function(r) r.Status))
        ' TIC-101 has five non-Unchanged line rows. The definition summary is "" because its lines
        ' match once both names are replaced.
        Assert.Equal({"", "5 line(s) changed", "Only in baseline", "Only in current"}, results.Select(Function(r) r.Summary))
        Assert.Null(results(2).CurrentObject)
        Assert.Null(results(3).BaselineObject)
    End Sub

    <Fact>
    Public Sub GeneratedDefinitionRenamed_PairsThroughItsOwner()
        Dim definition = FhxComparer.Compare(_baseline, _current)(0)

        Assert.Equal("__AAAA__", definition.BaselineObject.Identifier)
        Assert.Equal("__BBBB__", definition.CurrentObject.Identifier)
        Assert.Empty(FhxObjectComparer.CompareHeaderProperties(definition.BaselineObject, definition.CurrentObject, definition.Identifier))
        ' Without the logical identifier the two NAME values differ, giving exactly one header
        ' difference.
        Assert.Single(FhxObjectComparer.CompareHeaderProperties(definition.BaselineObject, definition.CurrentObject, Nothing))
        Assert.All(FhxObjectComparer.CompareLines(_baseline, definition.BaselineObject, _current, definition.CurrentObject, definition.Identifier),
                   Sub(d) Assert.Equal(FhxDifferenceType.Unchanged, d.DifferenceType))
    End Sub

    <Fact>
    Public Sub PropertyDifferences_MissingCountsAsEmptyAndNestedBlocksAreSkipped()
        ' Index 1 is TIC-101 in both files, since the definition is index 0.
        Dim b = _baseline.Objects(1), c = _current.Objects(1)

        Dim header = FhxObjectComparer.CompareHeaderProperties(b, c, Nothing)
        ' Values compare exactly, so TAG differs only by case; PLANT_AREA is absent in current and
        ' shows as empty.
        Assert.Equal({"TAG|TIC-101|tic-101", "PLANT_AREA|AREA_A|", "CATEGORY|Loops|Control"},
                     header.Select(Function(d) $"{d.PropertyName}|{d.BaselineValue}|{d.CurrentValue}"))

        Dim body = FhxObjectComparer.CompareBodyProperties(_baseline, b, _current, c, Nothing)
        ' DESCRIPTION and PERIOD match, and MODE inside the nested block is skipped. SCAN_RATE is
        ' absent in current and GAIN is absent in baseline.
        Assert.Equal({"SCAN_RATE|1|", "GAIN||2"}, body.Select(Function(d) $"{d.PropertyName}|{d.BaselineValue}|{d.CurrentValue}"))
    End Sub

    <Fact>
    Public Sub CompareLines_PairsRemovedAndAddedLinesAtOnePlace()
        Dim diffs = FhxObjectComparer.CompareLines(_baseline, _baseline.Objects(1), _current, _current.Objects(1), Nothing)

        Assert.Equal(11, diffs.Count)
        Assert.Equal({"Modified 5 5", "Removed 8 ", "Modified 10 9", "Modified 12 11", "Added  13"},
                     diffs.Where(Function(d) d.DifferenceType <> FhxDifferenceType.Unchanged).Select(Function(d) $"{d.DifferenceType} {d.BaselineLineNumber} {d.CurrentLineNumber}"))
        ' Index 9 is the added GAIN line just before the final brace; its baseline side stays
        ' Nothing.
        Assert.Equal("  GAIN=2", diffs(9).CurrentText)
        Assert.Null(diffs(9).BaselineText)
    End Sub

    <Fact>
    Public Sub ObjectComparer_TakesAnAbsentSide()
        Dim removed = _baseline.Objects(2)

        ' With no current side every OLD-1 line is Removed with an empty current number; nothing
        ' pairs as Modified.
        Assert.Equal({"Removed 15 ", "Removed 16 ", "Removed 17 "},
                     FhxObjectComparer.CompareLines(_baseline, removed, _current, Nothing, Nothing).Select(Function(d) $"{d.DifferenceType} {d.BaselineLineNumber} {d.CurrentLineNumber}"))
        ' OLD-1's header holds only TAG, so the single difference is TAG against "".
        Assert.Equal("OLD-1", FhxObjectComparer.CompareHeaderProperties(removed, Nothing, Nothing).Single().BaselineValue)
        ' OLD-1's body has no KEY=VALUE lines and the absent side is empty, so nothing differs.
        Assert.Empty(FhxObjectComparer.CompareBodyProperties(_baseline, removed, _current, Nothing, Nothing))
    End Sub
End Class
