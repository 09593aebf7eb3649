Imports BatchA.DeltaV.Fhx.Model

Namespace BatchA.DeltaV.Fhx.Comparison
''' <summary>
''' FhxComparer gives only the first four; Match, Different, Partial and Missing are read by
''' ComparisonStatusBrushConverter.
''' </summary>
Public Enum FhxComparisonStatus
    Unchanged
    Added
    Removed
    Modified
    Match
    Different
    [Partial]
    Missing
End Enum

''' <summary>
''' One object of either file. BaselineObject or CurrentObject is Nothing on the side where the
''' object is absent; Identifier is the logical identifier that the two sides pair on.
''' </summary>
Public Class FhxComparisonResult
    Public Property ObjectType As String
    Public Property Identifier As String
    Public Property Status As FhxComparisonStatus
    Public Property BaselineObject As FhxObject
    Public Property CurrentObject As FhxObject
    Public Property Summary As String
End Class
End Namespace
