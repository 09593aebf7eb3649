Imports BatchA.DeltaV.Fhx.Model

Namespace BatchA.DeltaV.Fhx.Comparison
''' <summary>
''' What the HTML and the Excel report both write: the count of each status, the columns of each
''' table, and the difference rows of a Modified result.
''' </summary>
Friend Module FhxReport
    Private ReadOnly CountedStatuses As FhxComparisonStatus() = {FhxComparisonStatus.Added, FhxComparisonStatus.Removed, FhxComparisonStatus.Modified, FhxComparisonStatus.Unchanged}
    Friend ReadOnly ResultColumns As String() = {"Object Type", "Identifier", "Status", "Summary"}
    Friend ReadOnly DifferenceColumns As String() = {"Object Type", "Identifier", "Difference", "Property", "Baseline Line", "Baseline", "Current Line", "Current"}

    Friend Function CountRows(results As List(Of FhxComparisonResult)) As List(Of Object())
        Return CountedStatuses.Select(Function(s) New Object() {s.ToString(), results.Where(Function(r) r.Status = s).Count()}).ToList()
    End Function

    Friend Function ResultRow(result As FhxComparisonResult) As Object()
        Return {result.ObjectType, result.Identifier, result.Status.ToString(), result.Summary}
    End Function

    ''' <summary>
    ''' For a Modified result its header and body property differences and its lines that are not
    ''' Unchanged; nothing for any other result.
    ''' </summary>
    Friend Function DifferenceRows(baseline As FhxDocument, current As FhxDocument, result As FhxComparisonResult) As List(Of Object())
        Dim rows As New List(Of Object())
        If result.Status <> FhxComparisonStatus.Modified Then Return rows
        Dim logical = FhxComparer.DetailIdentifier(result)
        For Each d In FhxObjectComparer.CompareHeaderProperties(result.BaselineObject, result.CurrentObject, logical)
            rows.Add({result.ObjectType, result.Identifier, "Header property", d.PropertyName, Nothing, d.BaselineValue, Nothing, d.CurrentValue})
        Next
        For Each d In FhxObjectComparer.CompareBodyProperties(baseline, result.BaselineObject, current, result.CurrentObject, logical)
            rows.Add({result.ObjectType, result.Identifier, "Other property", d.PropertyName, Nothing, d.BaselineValue, Nothing, d.CurrentValue})
        Next
        For Each d In FhxObjectComparer.CompareLines(baseline, result.BaselineObject, current, result.CurrentObject, logical)
            If d.DifferenceType = FhxDifferenceType.Unchanged Then Continue For
            rows.Add({result.ObjectType, result.Identifier, $"Line {d.DifferenceType}", Nothing, d.BaselineLineNumber, d.BaselineText, d.CurrentLineNumber, d.CurrentText})
        Next
        Return rows
    End Function
End Module
End Namespace
