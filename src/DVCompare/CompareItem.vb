' Groups comparison results for display and wraps each result for data binding. CompareGroup
' carries a type string, a display name and a read-only observable list of CompareItem objects.
' Each CompareItem holds one FhxComparisonResult and reads its name, status, summary and a
' one-character status symbol from it on every get. Result must therefore be set before anything
' reads these properties, or they throw a NullReferenceException.
Imports BatchA.DeltaV.Fhx.Comparison
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace DVCompare
Public Class CompareGroup
  Sub New()
    End Sub

  Public Property Type As String

  Public Property DisplayName As String

  ''' <summary>
  ''' The group owns this list, and callers fill it in place rather than replacing it, so bound
  ''' views keep watching the same collection.
  ''' </summary>
  Private ReadOnly _Items As New ObservableCollection(Of CompareItem)
  Public ReadOnly Property Items As ObservableCollection(Of CompareItem)
    Get
      Return _Items
    End Get
  End Property

End Class

Public Class CompareItem
  Implements INotifyPropertyChanged

  Sub New()

  End Sub
  Public Property Result As FhxComparisonResult

  ''' <summary>
  ''' The group whose DisplayName heads the item in the results list.
  ''' </summary>
  Public Property Group As CompareGroup

  Public ReadOnly Property Name As String
    Get
      Return Result.Identifier
    End Get
  End Property

  Public ReadOnly Property Status As FhxComparisonStatus
    Get
      Return Result.Status
    End Get
  End Property
  Public ReadOnly Property StatusText As String
    Get
      Return Status.ToString()
    End Get
  End Property

  Public ReadOnly Property Summary As String
    Get
      Return Result.Summary
    End Get
  End Property

  ''' <summary>
  ''' Maps Added to "+", Removed to "-" and Modified to "!". Any other status gives an empty string.
  ''' </summary>
  Public ReadOnly Property StatusSymbol As String
    Get
      Select Case Status
        Case FhxComparisonStatus.Added
          Return "+"
        Case FhxComparisonStatus.Removed
          Return "-"
        Case FhxComparisonStatus.Modified
          Return "!"
        Case Else
          Return String.Empty
      End Select
    End Get
  End Property


  ''' <summary>
  ''' No member of this class raises the event, so bound text does not refresh if Result or Group is
  ''' reassigned.
  ''' </summary>
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
End Namespace
