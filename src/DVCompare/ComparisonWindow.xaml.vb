' Shows the differences for one compared object in a window. The constructor computes everything
' once through FhxObjectComparer: header property differences, body property differences and line
' differences. It passes the same logical identifier to all three calls. Each property grid and
' its heading are hidden together when their list is empty. Line differences are shown through a
' filtered collection view that hides Unchanged lines unless the checkbox is ticked. The previous
' and next buttons step through that view, selecting the nearest changed line.
Imports BatchA.DeltaV.Fhx
Imports BatchA.DeltaV.Fhx.Comparison
Imports BatchA.DeltaV.Fhx.Model
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Namespace DVCompare
Partial Public Class ComparisonWindow

  ''' <summary>
  ''' _differences is the full line list, and _diffView is its filtered default view that the grid
  ''' shows. Both are set only at the end of the constructor, so the handlers check _diffView before
  ''' using it.
  ''' </summary>
  Private _differences  As List(Of FhxLineDifference)
  Private _diffView     As ICollectionView

  Public Sub New(baselineDocument As FhxDocument, currentDocument As FhxDocument, result As FhxComparisonResult)
        InitializeComponent()

        HeaderText.Text = $"{result.Identifier} - {result.Status}"
        DefinitionText.Text = String.Empty
        DefinitionText.Visibility = Visibility.Collapsed

        Dim LogicalIdentifier = GetLogicalIdentifier(result)
        ' The definition names are shown only for function block definitions that have both a
        ' baseline and a current object.
        If result.ObjectType = "FUNCTION_BLOCK_DEFINITION" AndAlso result.BaselineObject IsNot Nothing AndAlso result.CurrentObject IsNot Nothing Then
            DefinitionText.Text = $"Baseline definition: {result.BaselineObject.Identifier}{Environment.NewLine}Current definition: {result.CurrentObject.Identifier}"
            DefinitionText.Visibility = Visibility.Visible
        End If

        Dim HeaderDiffs = FhxObjectComparer.CompareHeaderProperties(result.BaselineObject, result.CurrentObject, LogicalIdentifier)
        PropertyGrid.ItemsSource = HeaderDiffs

        If HeaderDiffs.Count = 0 Then
            PropertyGrid.Visibility = Visibility.Collapsed
            HeaderPropertiesHeading.Visibility = Visibility.Collapsed
        Else
            PropertyGrid.Visibility = Visibility.Visible
            HeaderPropertiesHeading.Visibility = Visibility.Visible
        End If

    Dim BodyPropDiffs = FhxObjectComparer.CompareBodyProperties(baselineDocument, result.BaselineObject, currentDocument, result.CurrentObject, LogicalIdentifier)
    BodyPropertyGrid.ItemsSource = BodyPropDiffs
    If BodyPropDiffs.Count = 0 Then
      BodyPropertyGrid.Visibility = Visibility.Collapsed
      BodyPropertiesHeading.Visibility = Visibility.Collapsed
    Else
      BodyPropertyGrid.Visibility = Visibility.Visible
      BodyPropertiesHeading.Visibility = Visibility.Visible
    End If

    _differences = FhxObjectComparer.CompareLines(baselineDocument, result.BaselineObject, currentDocument, result.CurrentObject, LogicalIdentifier)
    ' The filter is attached before the view is bound, so the grid's first rendering is already
    ' filtered.
    _diffView = CollectionViewSource.GetDefaultView(_differences)
    _diffView.Filter = AddressOf FilterDifference
    DiffGrid.ItemsSource = _diffView
  End Sub

  Private Function FilterDifference(item As Object) As Boolean
    Dim Diff = TryCast(item, FhxLineDifference)
    If Diff Is Nothing Then
      Return False
    End If
    ' IsChecked is a nullable Boolean, so unchecked and indeterminate both hide Unchanged lines.
    If ShowUnchangedCheckBox.IsChecked = True Then
      Return True
    Else
      Return Diff.DifferenceType <> FhxDifferenceType.Unchanged
    End If
  End Function

  Private Sub ShowUnchangedChanged(sender As Object, e As Windows.RoutedEventArgs)
    If _diffView IsNot Nothing Then
      ' Re-runs FilterDifference over every line after the checkbox toggles.
      _diffView.Refresh()
    End If
  End Sub
  Private Sub Close_Click(sender As Object, e As Windows.RoutedEventArgs)
    Close()
  End Sub
  Private Sub NextDifference_Click(sender As Object, e As Windows.RoutedEventArgs)
    MoveToDifference(1)
  End Sub
  Private Sub PreviousDifference_Click(sender As Object, e As Windows.RoutedEventArgs)
    MoveToDifference(-1)
  End Sub

  Private Sub MoveToDifference(direction As Integer)
    If _diffView Is Nothing OrElse _diffView.IsEmpty Then
      Return
    End If

    ' Snapshots the rows the view currently exposes, so navigation follows the filter.
    Dim DiffItems = _diffView.Cast(Of FhxLineDifference)().ToList()
    If DiffItems.Count = 0 Then
      Return
    End If

    Dim Start As Integer
    Dim Current = TryCast(DiffGrid.SelectedItem, FhxLineDifference)
    If Current Is Nothing Then
      ' With no selection, the search starts one step outside the list. For example, with 5 rows,
      ' a backward search begins at 5 and first checks index 4.
      Start = If(direction > 0, -1, DiffItems.Count)
    Else
      ' If the selected line is not among the visible rows, IndexOf gives -1. A forward search
      ' then begins at index 0, and a backward loop from -2 down to 0 runs no iterations.
      Start = DiffItems.IndexOf(Current)
    End If

    ' Unchanged lines are skipped even when they are shown. If no changed line lies in that
    ' direction, the selection stays as it was.
    For i = Start + direction To If(direction > 0, DiffItems.Count - 1, 0) Step direction
      If DiffItems(i).DifferenceType = FhxDifferenceType.Unchanged Then
        Continue For
      End If
      DiffGrid.SelectedItem = DiffItems(i)
      DiffGrid.ScrollIntoView(DiffItems(i))
      Return
    Next
  End Sub

  ''' <summary>
  ''' Returns Nothing for a missing result, a non-function-block type, or a blank identifier.
  ''' </summary>
  Private Shared Function GetLogicalIdentifier(result As FhxComparisonResult) As String
    If result Is Nothing Then
      Return Nothing
    End If

    If result.ObjectType = "FUNCTION_BLOCK_DEFINITION" AndAlso Not String.IsNullOrWhiteSpace(result.Identifier) Then
      Return result.Identifier
    End If
    Return Nothing
  End Function
End Class
End Namespace
