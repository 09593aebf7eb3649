Namespace BatchA.DeltaV.Fhx.Model
''' <summary>
''' A loaded FHX file: every line of it, and its top-level objects in file order.
''' </summary>
Public Class FhxDocument
    Public Property FilePath As String
    Public Property Lines As String()
    Public Property Objects As New List(Of FhxObject)
End Class
End Namespace
