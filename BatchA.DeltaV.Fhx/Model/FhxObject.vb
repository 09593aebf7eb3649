Namespace BatchA.DeltaV.Fhx.Model
''' <summary>
''' A top-level block with a NAME or TAG. StartLine and EndLine are 1-based numbers in the
''' document's Lines of the keyword line and of the closing brace.
''' </summary>
Public Class FhxObject
    Public Property ObjectType As String
    Public Property Identifier As String
    ''' <summary>
    ''' The header attributes in file order, with quotes and comments removed.
    ''' </summary>
    Public Property HeaderProperties As New Dictionary(Of String, String)
    Public Property StartLine As Integer
    Public Property EndLine As Integer
End Class
End Namespace
