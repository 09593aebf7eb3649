' Holds the main window's state: the grouped comparison items, both file names, per-status counts,
' a status text and four visibility flags. Only the four Show setters raise PropertyChanged, and
' only when the value actually changes. Every other property is a plain auto-property, so code
' that changes them must call Notify with the matching names for bound views to update.
Imports BatchA.DeltaV.Fhx.Comparison
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace DVCompare
Public Class MainViewModel
  Implements INotifyPropertyChanged

  Sub New()

  End Sub

  ''' <summary>
  ''' Replacing the collection is not announced on its own. Call Notify("Groups") after assigning
  ''' it.
  ''' </summary>
  Public Property Groups As New ObservableCollection(Of CompareGroup)

  Public Property BaselineFileName As String
  Public Property CurrentFileName As String

  Public Property AddedCount As Integer
  Public Property RemovedCount As Integer
  Public Property ModifiedCount As Integer
  Public Property UnchangedCount As Integer
  Public Property Status As String
  Public Property AppVersion As String


  ''' <summary>
  ''' By default added, removed and modified items are shown, and unchanged items are hidden.
  ''' </summary>
  Private _showAdded As Boolean = True
  Public Property ShowAdded As Boolean
    Get
      Return _showAdded
    End Get
    Set
      If _showAdded <> value Then
        _showAdded = value
        Notify("ShowAdded")
      End If
    End Set
  End Property

  Private _showRemoved As Boolean = True
  Public Property ShowRemoved As Boolean
    Get
      Return _showRemoved
    End Get
    Set
      If _showRemoved <> value Then
        _showRemoved = value
        Notify("ShowRemoved")
      End If
    End Set
  End Property

  Private _showModified As Boolean = True
  Public Property ShowModified As Boolean
    Get
      Return _showModified
    End Get
    Set
      If _showModified <> value Then
        _showModified = value
        Notify("ShowModified")
      End If
    End Set
  End Property

  Private _showUnchanged As Boolean = False
  Public Property ShowUnchanged As Boolean
    Get
      Return _showUnchanged
    End Get
    Set
      If _showUnchanged <> value Then
        _showUnchanged = value
        Notify("ShowUnchanged")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Built from the counts on each read. For example, counts 2, 1, 3 and 0 give "Added: 2
  ''' Removed: 1   Modified: 3   Unchanged: 0". It needs Notify("Summary") after the counts change.
  ''' </summary>
  Public ReadOnly Property Summary As String
    Get
      Return $"Added: {AddedCount}   " &
             $"Removed: {RemovedCount}   " &
             $"Modified: {ModifiedCount}   " &
             $"Unchanged: {UnchangedCount}"
    End Get
  End Property

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Raises one event per name, in the order given. Passing no names raises nothing.
  ''' </summary>
  Public Sub Notify(ParamArray names() As String)
    For Each n In names
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(n))
    Next
  End Sub
End Class
End Namespace
