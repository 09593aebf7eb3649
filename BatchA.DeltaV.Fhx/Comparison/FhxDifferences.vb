Namespace BatchA.DeltaV.Fhx.Comparison
Public Enum FhxDifferenceType
    Unchanged
    Added
    Removed
    Modified
End Enum

''' <summary>
''' A property whose value differs; a property missing on one side has an empty value there.
''' </summary>
Public Class FhxPropertyDifference
    Public Property PropertyName As String
    Public Property BaselineValue As String
    Public Property CurrentValue As String
End Class

''' <summary>
''' A line of the compared objects. Numbers are the file's, and number and text are empty on the
''' side where the line is absent.
''' </summary>
Public Class FhxLineDifference
    Public Property DifferenceType As FhxDifferenceType
    Public Property BaselineLineNumber As Integer?
    Public Property BaselineText As String
    Public Property CurrentLineNumber As Integer?
    Public Property CurrentText As String
End Class
End Namespace
