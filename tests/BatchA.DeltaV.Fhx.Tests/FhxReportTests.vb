Imports ClosedXML.Excel

Public Class FhxReportTests
    ''' <summary>
    ''' Each test gets fresh fields: the baseline and current texts from FhxComparisonTests are
    ''' written to temporary files and loaded, so both exporters see the same inputs.
    ''' </summary>
    Private ReadOnly _baseline As FhxDocument = FhxLoader.Load(FhxFiles.Write(FhxComparisonTests.BaselineText))
    Private ReadOnly _current As FhxDocument = FhxLoader.Load(FhxFiles.Write(FhxComparisonTests.CurrentText))
    ''' <summary>
    ''' Field initializers run in declaration order, so this comparison must come after both
    ''' documents it reads.
    ''' </summary>
    Private ReadOnly _results As List(Of FhxComparisonResult) = FhxComparer.Compare(_baseline, _current)
    ''' <summary>
    ''' A new recorder per test instance means Values holds only the progress reported by that
    ''' test's export.
    ''' </summary>
    Private ReadOnly _progress As New RecordingProgress()

    Private Class RecordingProgress
        Implements IProgress(Of Integer)
        ''' <summary>
        ''' Keeps every reported value in order, so a test can check the final value.
        ''' </summary>
        Public ReadOnly Values As New List(Of Integer)
        Public Sub Report(value As Integer) Implements IProgress(Of Integer).Report
            Values.Add(value)
        End Sub
    End Class

    <Fact>
    Public Sub HtmlExport_WritesTheWholeComparisonEncoded()
        ' GetTempFileName creates an empty file, which the export then writes over.
        Dim path = IO.Path.GetTempFileName()
        FhxComparisonHtmlExporter.Export(_baseline, _current, _results, path, _progress)
        Dim html = File.ReadAllText(path)

        Assert.Contains(IO.Path.GetFileName(_baseline.FilePath), html)
        Assert.Contains(IO.Path.GetFileName(_current.FilePath), html)
        Assert.Contains("<tr><td>Added</td><td>1</td></tr>", html)
        Assert.Contains("<tr><td>Unchanged</td><td>1</td></tr>", html)
        Assert.Contains("<tr><td>MODULE_INSTANCE</td><td>OLD-1</td><td>Removed</td><td>Only in baseline</td></tr>", html)
        Assert.Contains("<td>TIC-101/LOOP</td><td>Unchanged</td>", html)
        ' The line's quotes, angle brackets and ampersand must be entity-encoded. The next
        ' assertion confirms that the raw "<MAN" text never appears.
        Assert.Contains("MODE=&quot;&lt;MAN &amp; AUTO&gt;&quot;", html)
        Assert.DoesNotContain("<MAN", html)
        Assert.Equal(100, _progress.Values.Last())
    End Sub

    <Fact>
    Public Sub ExcelExport_WritesSummaryResultsAndDifferences()
        Dim path = IO.Path.GetTempFileName() & ".xlsx"
        FhxComparisonExcelExporter.Export(path, _baseline, _current, _results, _progress)

        Using workbook As New XLWorkbook(path)
            Dim summary = workbook.Worksheet("Summary")
            Assert.Equal(IO.Path.GetFileName(_baseline.FilePath), summary.Cell(1, 2).GetString())
            Assert.Equal(IO.Path.GetFileName(_current.FilePath), summary.Cell(2, 2).GetString())
            ' Summary rows 5 through 8 hold a status name in column 1 and its count in column 2,
            ' in this fixed order.
            Assert.Equal({"Added 1", "Removed 1", "Modified 1", "Unchanged 1"},
                         Enumerable.Range(5, 4).Select(Function(r) $"{summary.Cell(r, 1).GetString()} {summary.Cell(r, 2).GetValue(Of Integer)()}"))

            Dim results = workbook.Worksheet("Results")
            ' Results rows 2 through 5 list identifiers in column 2, with the Modified object
            ' TIC-101 in row 3.
            Assert.Equal({"TIC-101/LOOP", "TIC-101", "OLD-1", "NEW-1"}, Enumerable.Range(2, 4).Select(Function(r) results.Cell(r, 2).GetString()))
            Assert.Equal("5 line(s) changed", results.Cell(3, 4).GetString())

            ' Single fails unless exactly one Differences row has this text, leading spaces
            ' included, in column 8.
            Dim changed = workbook.Worksheet("Differences").RowsUsed().Single(Function(r) r.Cell(8).GetString() = "    MODE=""<MAN & AUTO>""")
            Assert.Equal("Line Modified", changed.Cell(3).GetString())
            Assert.Equal(12, changed.Cell(5).GetValue(Of Integer)())
        End Using
        Assert.Equal(100, _progress.Values.Last())
    End Sub
End Class
