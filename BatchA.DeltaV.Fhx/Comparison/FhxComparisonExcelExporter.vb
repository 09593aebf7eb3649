Imports BatchA.DeltaV.Fhx.Model
Imports ClosedXML.Excel

Namespace BatchA.DeltaV.Fhx.Comparison
''' <summary>
''' Writes a comparison as an .xlsx workbook with the sheets Summary, Results and Differences.
''' </summary>
Public Class FhxComparisonExcelExporter
    ''' <summary>
    ''' Builds all three sheets in one in-memory workbook and writes the file only at SaveAs.
    ''' Progress goes 0, then up to 90 through the Differences loop, then 100 once the file is
    ''' saved.
    ''' </summary>
    Public Shared Sub Export(filePath As String, baseline As FhxDocument, current As FhxDocument, results As List(Of FhxComparisonResult), progress As IProgress(Of Integer))
        progress?.Report(0)
        Using workbook As New XLWorkbook()
            Dim summary = workbook.Worksheets.Add("Summary")
            WriteRow(summary, 1, {"Baseline", Path.GetFileName(baseline.FilePath)})
            WriteRow(summary, 2, {"Current", Path.GetFileName(current.FilePath)})
            WriteRow(summary, 4, {"Status", "Count"})
            Dim counts = FhxReport.CountRows(results)
            For i = 0 To counts.Count - 1
                ' Count rows start at row 5, so row 3 stays blank between the file names and the
                ' Status/Count heading. There is one row per counted status.
                WriteRow(summary, 5 + i, counts(i))
            Next

            Dim resultSheet = workbook.Worksheets.Add("Results")
            WriteRow(resultSheet, 1, FhxReport.ResultColumns)
            For i = 0 To results.Count - 1
                ' Results start at row 2 because row 1 holds the column headings.
                WriteRow(resultSheet, i + 2, FhxReport.ResultRow(results(i)))
            Next

            Dim differences = workbook.Worksheets.Add("Differences")
            WriteRow(differences, 1, FhxReport.DifferenceColumns)
            Dim row = 2
            ' A running row counter is needed because each result adds zero or more difference
            ' rows; only Modified results add any.
            For i = 0 To results.Count - 1
                For Each values In FhxReport.DifferenceRows(baseline, current, results(i))
                    WriteRow(differences, row, values)
                    row += 1
                Next
                ' Integer division scales progress to 0..90, e.g. 3 of 4 results gives 270 \ 4 =
                ' 67. With no results the loop never runs, so there is no division by zero.
                progress?.Report((i + 1) * 90 \ results.Count)
            Next

            workbook.SaveAs(filePath)
        End Using
        progress?.Report(100)
    End Sub

    Private Shared Sub WriteRow(sheet As IXLWorksheet, row As Integer, values As Object())
        For i = 0 To values.Length - 1
            ' FromObject lets one row mix strings, integers and Nothing, such as the line-number
            ' columns that are Nothing on an absent side.
            sheet.Cell(row, i + 1).Value = XLCellValue.FromObject(values(i))
        Next
    End Sub
End Class
End Namespace
