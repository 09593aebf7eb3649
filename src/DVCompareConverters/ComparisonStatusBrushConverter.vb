' Maps an FhxComparisonStatus value to a fixed brush for one-way WPF bindings, falling back to
' black for anything else.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports BatchA.DeltaV.Fhx.Comparison

Namespace DVCompareConverters
''' <summary>
''' Converts comparison status to the color used to render that status in the UI.
''' </summary>
Public Class ComparisonStatusBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing, other types and values that are not a status all take this path, so the binding
        ' always gets a brush.
        If TypeOf value IsNot FhxComparisonStatus Then
            Return Brushes.Black
        End If

        Select Case CType(value, FhxComparisonStatus)
            Case FhxComparisonStatus.Match
                Return Brushes.DarkGreen
            Case FhxComparisonStatus.Different
                Return Brushes.DarkRed
            Case FhxComparisonStatus.Partial
                Return Brushes.DarkGoldenrod
            Case FhxComparisonStatus.Missing
                Return Brushes.Gray
            ' Any status outside the four listed cases, including undefined enum values, renders
            ' black like non-status input.
            Case Else
                Return Brushes.Black
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Converting back is not supported, so a binding that writes back to its source will throw
        ' here.
        Throw New NotSupportedException()
    End Function

End Class
End Namespace
