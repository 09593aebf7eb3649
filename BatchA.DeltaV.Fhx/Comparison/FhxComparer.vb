Imports BatchA.DeltaV.Fhx.Model

Namespace BatchA.DeltaV.Fhx.Comparison
''' <summary>
''' Pairs the objects of two documents on object type and logical identifier, in any letter case,
''' and gives each pair or lone object its status.
''' </summary>
Public Class FhxComparer
    Private Const Definition As String = "FUNCTION_BLOCK_DEFINITION"
    Private Shared ReadOnly BlockUse As New Regex("\bFUNCTION_BLOCK\s+NAME=""([^""]*)""\s+DEFINITION=""(__[^""]*)""")

    ''' <summary>
    ''' The baseline's objects in file order, then those only in current, in file order.
    ''' </summary>
    Public Shared Function Compare(baseline As FhxDocument, current As FhxDocument) As List(Of FhxComparisonResult)
        Dim baselineIds = LogicalIdentifiers(baseline), currentIds = LogicalIdentifiers(current)
        Dim currentByKey As New Dictionary(Of String, FhxObject)(StringComparer.OrdinalIgnoreCase)
        For Each obj In current.Objects
            currentByKey.TryAdd(obj.ObjectType & "|" & currentIds(obj), obj)
        Next

        Dim paired As New HashSet(Of FhxObject)
        Dim results As New List(Of FhxComparisonResult)
        For Each obj In baseline.Objects
            Dim match As FhxObject = Nothing
            If Not currentByKey.TryGetValue(obj.ObjectType & "|" & baselineIds(obj), match) OrElse Not paired.Add(match) Then match = Nothing
            results.Add(Result(baseline, obj, current, match, baselineIds(obj)))
        Next
        For Each obj In current.Objects.Where(Function(o) Not paired.Contains(o))
            results.Add(Result(baseline, Nothing, current, obj, currentIds(obj)))
        Next
        Return results
    End Function

    Private Shared Function Result(baseline As FhxDocument, baselineObject As FhxObject, current As FhxDocument, currentObject As FhxObject, identifier As String) As FhxComparisonResult
        Dim r As New FhxComparisonResult With {.ObjectType = If(baselineObject, currentObject).ObjectType, .Identifier = identifier,
                                               .BaselineObject = baselineObject, .CurrentObject = currentObject}
        If currentObject Is Nothing Then
            r.Status = FhxComparisonStatus.Removed
            r.Summary = "Only in baseline"
        ElseIf baselineObject Is Nothing Then
            r.Status = FhxComparisonStatus.Added
            r.Summary = "Only in current"
        Else
            Dim changed = FhxObjectComparer.CompareLines(baseline, baselineObject, current, currentObject, DetailIdentifier(r)).Where(Function(d) d.DifferenceType <> FhxDifferenceType.Unchanged).Count()
            r.Status = If(changed = 0, FhxComparisonStatus.Unchanged, FhxComparisonStatus.Modified)
            r.Summary = If(changed = 0, "", $"{changed} line(s) changed")
        End If
        Return r
    End Function

    ''' <summary>
    ''' The logicalIdentifier for FhxObjectComparer, as ComparisonWindow passes it, so that the list,
    ''' the details and the reports agree.
    ''' </summary>
    Friend Shared Function DetailIdentifier(result As FhxComparisonResult) As String
        Return If(result.ObjectType = Definition, result.Identifier, Nothing)
    End Function

    ''' <summary>
    ''' Each object's Identifier, but for a definition with a generated name (beginning with "__")
    ''' "owner/block": the object whose body holds FUNCTION_BLOCK NAME="block" DEFINITION="that name".
    ''' </summary>
    Private Shared Function LogicalIdentifiers(doc As FhxDocument) As Dictionary(Of FhxObject, String)
        Dim users As New Dictionary(Of String, (Owner As FhxObject, Block As String))(StringComparer.OrdinalIgnoreCase)
        For Each obj In doc.Objects
            For n = obj.StartLine To obj.EndLine
                For Each m As Match In BlockUse.Matches(doc.Lines(n - 1))
                    users.TryAdd(m.Groups(2).Value, (obj, m.Groups(1).Value))
                Next
            Next
        Next
        Return doc.Objects.ToDictionary(Function(o) o, Function(o) LogicalIdentifier(o, users, New HashSet(Of FhxObject)))
    End Function

    Private Shared Function LogicalIdentifier(obj As FhxObject, users As Dictionary(Of String, (Owner As FhxObject, Block As String)), seen As HashSet(Of FhxObject)) As String
        Dim use As (Owner As FhxObject, Block As String) = Nothing
        If obj.ObjectType = Definition AndAlso obj.Identifier.StartsWith("__") AndAlso users.TryGetValue(obj.Identifier, use) AndAlso seen.Add(obj) Then
            Return LogicalIdentifier(use.Owner, users, seen) & "/" & use.Block
        End If
        Return obj.Identifier
    End Function
End Class
End Namespace
