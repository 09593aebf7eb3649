Imports BatchA.DeltaV.Fhx.Model

Namespace BatchA.DeltaV.Fhx.Comparison
''' <summary>
''' Writes a comparison as one self-contained HTML file; every text is HTML-encoded.
''' </summary>
Public Class FhxComparisonHtmlExporter
    ''' <summary>
    ''' Builds the whole page in a StringBuilder and writes it with one WriteAllText at the end.
    ''' Progress goes 0, then up to 90 while difference rows are gathered, then 100. The file path
    ''' comes after the results here, unlike in the Excel export.
    ''' </summary>
    Public Shared Sub Export(baseline As FhxDocument, current As FhxDocument, results As List(Of FhxComparisonResult), filePath As String, progress As IProgress(Of Integer))
        progress?.Report(0)
        Dim html As New StringBuilder()
        html.Append("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>DVCompare report</title>")
        ' pre-wrap keeps leading indentation and the line feeds of multi-line body property values
        ' visible in cells.
        html.Append("<style>body{font-family:sans-serif}table{border-collapse:collapse;margin-bottom:1em}th,td{border:1px solid #ccc;padding:2px 6px;text-align:left;white-space:pre-wrap}</style></head><body>")
        html.Append("<h1>DVCompare report</h1>")
        html.Append($"<p>Baseline: {Encode(Path.GetFileName(baseline.FilePath))}<br>Current: {Encode(Path.GetFileName(current.FilePath))}</p>")
        ' The count table has no heading of its own and follows the file names directly.
        AppendTable(html, {"Status", "Count"}, FhxReport.CountRows(results))
        html.Append("<h2>Results</h2>")
        AppendTable(html, FhxReport.ResultColumns, results.Select(AddressOf FhxReport.ResultRow))

        html.Append("<h2>Differences</h2>")
        Dim rows As New List(Of Object())
        ' Rows are gathered per result so progress can be reported as each one finishes; the table
        ' is appended once afterwards. With no results the loop body never runs.
        For i = 0 To results.Count - 1
            rows.AddRange(FhxReport.DifferenceRows(baseline, current, results(i)))
            progress?.Report((i + 1) * 90 \ results.Count)
        Next
        AppendTable(html, FhxReport.DifferenceColumns, rows)
        html.Append("</body></html>")
        File.WriteAllText(filePath, html.ToString())
        progress?.Report(100)
    End Sub

    Private Shared Sub AppendTable(html As StringBuilder, columns As String(), rows As IEnumerable(Of Object()))
        html.Append("<table><tr>")
        For Each column In columns
            html.Append($"<th>{Encode(column)}</th>")
        Next
        html.Append("</tr>")
        For Each row In rows
            html.Append("<tr>")
            For Each value In row
                ' Convert.ToString turns Nothing into an empty string, so absent line numbers show
                ' as empty cells. HtmlEncode then escapes text such as "<MAN & AUTO>" so it shows
                ' as text, not markup.
                html.Append($"<td>{Encode(Convert.ToString(value))}</td>")
            Next
            html.Append("</tr>")
        Next
        html.Append("</table>")
    End Sub

    Private Shared Function Encode(text As String) As String
        Return WebUtility.HtmlEncode(text)
    End Function
End Class
End Namespace
