' Drives a window that loads two DeltaV FHX exports, compares them and lists the per-object
' results. Each Open handler loads one document and drops any earlier results. Compare_Click needs
' both documents loaded; it stores the comparer's result list, then fills the counts and the
' grouped list. PopulateResults rebuilds the displayed view from that stored list whenever the
' status checkboxes, search text or sort choice change, so filtering never re-runs the comparison.
' Double-clicking an item opens a detail window, and the two export handlers write HTML or Excel
' reports on a worker thread from the same two documents and result list.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports BatchA.DeltaV.Fhx
Imports BatchA.DeltaV.Fhx.Comparison
Imports BatchA.DeltaV.Fhx.Model
Imports Microsoft.Win32

Namespace DVCompare
Partial Public Class MainWindow
    ''' <summary>
    ''' _vm is the window's DataContext; view-model properties are set here and then passed by name
    ''' to Notify so the bound controls update.
    ''' </summary>
    Private ReadOnly _vm As New MainViewModel()

    Private _baseline As FhxDocument
    Private _current As FhxDocument
    Private _baselinePath As String
    Private _currentPath As String
    ''' <summary>
    ''' Holds the full, unfiltered comparison output; Nothing means no comparison has been run for
    ''' the currently loaded pair, which the export handlers check before writing.
    ''' </summary>
    Private _allResults As List(Of FhxComparisonResult)

    ''' <summary>
    ''' Maps FHX object-type keys to group headings, matched case-insensitively; a type missing from
    ''' this table is headed by its raw key.
    ''' </summary>
    Private ReadOnly _friendlyNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"MODULE_CLASS", "Module Classes"},
        {"MODULE_INSTANCE", "Module Instances"},
        {"FUNCTION_BLOCK_DEFINITION", "Function Block Definitions"},
        {"BATCH_RECIPE", "Recipes"},
        {"BATCH_EQUIPMENT_PHASE_CLASS", "Phase Classes"},
        {"BATCH_EQUIPMENT_UNIT_MODULE_CLASS", "Unit Module Classes"},
        {"ENUMERATION_SET", "Enumeration Sets"}
    }

    Public Sub New()
        InitializeComponent()
        ' Set right after InitializeComponent so the XAML bindings resolve against the view model;
        ' the title shows the same version string.
        DataContext = _vm
        _vm.AppVersion = AppInfo.GetAppVersionString()
        Me.Title = _vm.AppVersion
    End Sub

    Private Sub OpenBaseline_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New OpenFileDialog With {
            .Title = "Select Baseline FHX File",
            .Filter = "DeltaV Export files (*.fhx)|*.fhx",
            .CheckFileExists = True
        }

        If dlg.ShowDialog(Me) <> True Then Return

        Try
            Cursor = Cursors.Wait
            _vm.Status = "Loading baseline..."
            _vm.Notify(NameOf(MainViewModel.Status))

            _baselinePath = dlg.FileName
            ' If loading throws, the catch reports the message, _baseline keeps the earlier
            ' document and the displayed file name is not updated.
            _baseline = FhxLoader.Load(_baselinePath)
            ' The last comparison belongs to the previous file, so its results are dropped until
            ' the next Compare.
            _allResults = Nothing
            ResultsList.ItemsSource = Nothing
            _vm.BaselineFileName = Path.GetFileName(_baselinePath)
            _vm.Status = $"Baseline loaded: {_baseline.Objects.Count} objects."
            _vm.Notify(NameOf(MainViewModel.BaselineFileName), NameOf(MainViewModel.Status))
        Catch ex As Exception
            _vm.Status = "Unable to load baseline: " & ex.Message
            _vm.Notify(NameOf(MainViewModel.Status))
        Finally
            Cursor = Cursors.Arrow
        End Try
    End Sub

    Private Sub OpenCurrent_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New OpenFileDialog With {
            .Title = "Select Current FHX File",
            .Filter = "DeltaV Export files (*.fhx)|*.fhx",
            .CheckFileExists = True
        }

        If dlg.ShowDialog(Me) <> True Then Return

        Try
            Cursor = Cursors.Wait
            _vm.Status = "Loading current file..."
            _vm.Notify(NameOf(MainViewModel.Status))

            _currentPath = dlg.FileName
            _current = FhxLoader.Load(_currentPath)
            _allResults = Nothing
            ResultsList.ItemsSource = Nothing
            _vm.CurrentFileName = Path.GetFileName(_currentPath)
            _vm.Status = $"Current file loaded: {_current.Objects.Count} objects."
            _vm.Notify(NameOf(MainViewModel.CurrentFileName), NameOf(MainViewModel.Status))
        Catch ex As Exception
            _vm.Status = "Unable to load current file: " & ex.Message
            _vm.Notify(NameOf(MainViewModel.Status))
        Finally
            Cursor = Cursors.Arrow
        End Try
    End Sub

    Private Sub Compare_Click(sender As Object, e As RoutedEventArgs)
        ' Both documents must be loaded; each guard names the missing one and stops before the
        ' comparer is called.
        If _baseline Is Nothing Then
            _vm.Status = "Select a baseline FHX file first."
            _vm.Notify(NameOf(MainViewModel.Status))
            Return
        End If

        If _current Is Nothing Then
            _vm.Status = "Select a current FHX file first."
            _vm.Notify(NameOf(MainViewModel.Status))
            Return
        End If

        Try
            Cursor = Cursors.Wait
            _vm.Status = "Comparing..."
            _vm.Notify(NameOf(MainViewModel.Status))

            ' UpdateCounts tallies the whole result list regardless of filters, while
            ' PopulateResults applies the checkboxes, search and sort; the status set afterwards
            ' overwrites the shown-items text PopulateResults writes.
            _allResults = FhxComparer.Compare(_baseline, _current)
            UpdateCounts()
            PopulateResults()

            _vm.Status = $"Comparison complete: {_allResults.Count} objects."
            _vm.Notify(NameOf(MainViewModel.Status), NameOf(MainViewModel.Summary))

            ' Any is False for an empty list too, so comparing two files with no objects also
            ' shows the no-differences message.
            If _allResults.Any(Function(r) r.Status <> FhxComparisonStatus.Unchanged) = False Then
                MessageBox.Show("No configuration differences were found between the two FHX files.", "DVCompare", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            _vm.Status = "Comparison failed: " & ex.Message
            _vm.Notify(NameOf(MainViewModel.Status))
        Finally
            Cursor = Cursors.Arrow
        End Try
    End Sub

    Private Sub UpdateCounts()
        ' Each status is counted over the full unfiltered list; a result whose status is none of
        ' these four adds to no counter.
        _vm.AddedCount = _allResults.AsEnumerable().Count(Function(r) r.Status = FhxComparisonStatus.Added)
        _vm.RemovedCount = _allResults.AsEnumerable().Count(Function(r) r.Status = FhxComparisonStatus.Removed)
        _vm.ModifiedCount = _allResults.AsEnumerable().Count(Function(r) r.Status = FhxComparisonStatus.Modified)
        _vm.UnchangedCount = _allResults.AsEnumerable().Count(Function(r) r.Status = FhxComparisonStatus.Unchanged)
        _vm.Notify(NameOf(MainViewModel.AddedCount), NameOf(MainViewModel.RemovedCount), NameOf(MainViewModel.ModifiedCount), NameOf(MainViewModel.UnchangedCount), NameOf(MainViewModel.Summary))
    End Sub

    Private Sub PopulateResults()
        _vm.Groups.Clear()

        ' With no comparison yet, only the group collection is emptied and the status text is left
        ' as it is.
        If _allResults Is Nothing Then Return
        Dim searchRegex As Regex = Nothing
        ' Blank or whitespace-only search text disables name filtering, so every status-visible
        ' result is listed.
        If Not String.IsNullOrWhiteSpace(SearchBox.Text) Then
            Dim pattern = WildcardToRegex(SearchBox.Text)
            If pattern IsNot Nothing Then
                searchRegex = New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            End If
        End If

        Dim groups As New Dictionary(Of String, CompareGroup)(StringComparer.OrdinalIgnoreCase)

        ' A result must pass both its status checkbox and the name search before it is placed in a
        ' group.
        For Each result In _allResults
            Select Case result.Status
                Case FhxComparisonStatus.Added
                    If Not _vm.ShowAdded Then Continue For
                Case FhxComparisonStatus.Removed
                    If Not _vm.ShowRemoved Then Continue For
                Case FhxComparisonStatus.Modified
                    If Not _vm.ShowModified Then Continue For
                Case FhxComparisonStatus.Unchanged
                    If Not _vm.ShowUnchanged Then Continue For
            End Select

            If searchRegex IsNot Nothing Then
                ' A missing Identifier is matched as empty text, so only patterns that can match
                ' nothing, such as a lone *, keep it.
                Dim name As String = If(result.Identifier, String.Empty)
                If Not searchRegex.IsMatch(name) Then Continue For
            End If

            Dim targetGroup As CompareGroup = Nothing
            ' Groups are created lazily, so a type with no visible results gets no heading, and
            ' _vm.Groups keeps the order in which each type first appears; type keys differing
            ' only in case share one group.
            If Not groups.TryGetValue(result.ObjectType, targetGroup) Then
                Dim displayName As String = Nothing
                If Not _friendlyNames.TryGetValue(result.ObjectType, displayName) Then displayName = result.ObjectType
                targetGroup = New CompareGroup With {.Type = result.ObjectType, .DisplayName = displayName}
                groups.Add(result.ObjectType, targetGroup)
                _vm.Groups.Add(targetGroup)
            End If

            targetGroup.Items.Add(New CompareItem With {.Result = result, .Group = targetGroup})
        Next

        For Each group In _vm.Groups
            Dim sortedItems As List(Of CompareItem)
            ' Index 1 sorts Modified, Added, Removed, Unchanged via StatusSortOrder and then by
            ' name; any other index, including no selection, sorts by name alone, ignoring case.
            If SortComboBox.SelectedIndex = 1 Then
                sortedItems = group.Items.OrderBy(Function(i) StatusSortOrder(i.Status)).ThenBy(Function(i) i.Name, StringComparer.OrdinalIgnoreCase).ToList()
            Else
                sortedItems = group.Items.OrderBy(Function(i) i.Name, StringComparer.OrdinalIgnoreCase).ToList()
            End If

            ' The sorted items are copied back into the same Items collection, which the
            ' flattening below reads group by group.
            group.Items.Clear()
            For Each item In sortedItems
                group.Items.Add(item)
            Next
        Next

        ' The list shows the groups in order, each headed by its DisplayName above its sorted items.
        Dim view As New ListCollectionView(_vm.Groups.SelectMany(Function(g) g.Items).ToList())
        ' Items are already in group order, so grouping by heading text keeps the sorted order
        ' inside each heading.
        view.GroupDescriptions.Add(New PropertyGroupDescription("Group.DisplayName"))
        ResultsList.ItemsSource = view

        ' Counts only items that passed the filters, e.g. 40 results with 25 Unchanged hidden
        ' reports 15 shown.
        Dim totalCount = _vm.Groups.Sum(Function(g) g.Items.Count)
        _vm.Status = $"{totalCount} comparison item(s) shown."
        _vm.Notify(NameOf(MainViewModel.Status))
    End Sub

    ''' <summary>
    ''' Sort key for the status-first view; lower numbers come first and any status outside the four
    ''' known values gets 9, placing it last.
    ''' </summary>
    Private Function StatusSortOrder(status As FhxComparisonStatus) As Integer
        Select Case status
            Case FhxComparisonStatus.Modified
                Return 0
            Case FhxComparisonStatus.Added
                Return 1
            Case FhxComparisonStatus.Removed
                Return 2
            Case FhxComparisonStatus.Unchanged
                Return 3
            Case Else
                Return 9
        End Select
    End Function

    Private Sub StatusFilter_Changed(sender As Object, e As RoutedEventArgs)
        ' Each checkbox change rebuilds the list from the stored results without running the
        ' comparison again.
        PopulateResults()
    End Sub

    Private Sub CompareItem_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Only a double click opens the detail window; single clicks fall through to normal list
        ' selection.
        If e.ClickCount <> 2 Then Return

        Dim element = TryCast(sender, FrameworkElement)
        If element Is Nothing Then Return

        Dim item = TryCast(element.DataContext, CompareItem)
        If item Is Nothing Then Return

        ' The detail window receives both whole documents plus the chosen result, and is modal and
        ' owned by this window.
        Dim dialog As New ComparisonWindow(_baseline, _current, item.Result) With {.Owner = Me}
        dialog.ShowDialog()
        ' Marks the double click handled so it is not routed further after the dialog closes.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Escapes the trimmed text so every character is literal, then turns escaped * into .* and
    ''' escaped ? into a single-character dot. Example: PV?* escapes to PV\?\* and becomes PV..*. No
    ''' anchors are added, so the pattern may match anywhere inside the identifier.
    ''' </summary>
    Private Function WildcardToRegex(pattern As String) As String
        If String.IsNullOrWhiteSpace(pattern) Then Return Nothing
        Dim escaped = Regex.Escape(pattern.Trim())
        Return escaped.Replace("\*", ".*").Replace("\?", ".")
    End Function

    ''' <summary>
    ''' Rebuilds on every keystroke, so the list follows the search text as it is typed.
    ''' </summary>
    Private Sub SearchBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        PopulateResults()
    End Sub

    Private Sub SearchBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            ' Clearing the box raises TextChanged, which rebuilds the list without a search
            ' filter.
            SearchBox.Clear()
            e.Handled = True
        End If
    End Sub

    Private Sub ClearSearch_Click(sender As Object, e As RoutedEventArgs)
        SearchBox.Clear()
        ' Focus returns to the box so a new search can be typed straight away.
        SearchBox.Focus()
    End Sub

    Private Sub SortComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        PopulateResults()
    End Sub

    Private Sub Exit_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub License_Enter_Click(sender As Object, e As RoutedEventArgs)
        Dim currentApp = TryCast(Application.Current, App)
        If currentApp IsNot Nothing Then
            ' The dialog's returned message is shown first and, when a license is then present,
            ' replaced by the holder, organisation and expiry date in day, abbreviated month, year
            ' form.
            Dim status = currentApp.ReplaceLicenseViaDialog()
            _vm.Status = status
            _vm.Notify(NameOf(MainViewModel.Status))
            If currentApp.CurrentLicense IsNot Nothing Then
                _vm.Status = $"Licensed to {currentApp.CurrentLicense.LicenseUser} - {currentApp.CurrentLicense.Organisation}, expires {currentApp.CurrentLicense.ExpiresUtc:dd-MMM-yyyy}."
                _vm.Notify(NameOf(MainViewModel.Status))
            End If
        End If
    End Sub

    Private Async Sub ExportReport_Click(sender As Object, e As RoutedEventArgs)
        ' Export needs both documents and a result list; loading either file after a comparison
        ' clears the list, so a fresh Compare is required.
        If _baseline Is Nothing OrElse _current Is Nothing OrElse _allResults Is Nothing Then
            MessageBox.Show(Me, "Run a comparison first.", "DVCompare", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' The suggested name is the current file's name with its extension replaced, e.g.
        ' Plant.fhx gives Plant.html.
        Dim dialog As New SaveFileDialog With {
            .Title = "Export DVCompare HTML report",
            .Filter = "HTML Report (*.html)|*.html",
            .DefaultExt = ".html",
            .AddExtension = True,
            .FileName = Path.GetFileNameWithoutExtension(_currentPath) & ".html"
        }

        If dialog.ShowDialog(Me) <> True Then Return

        ' Progress is created on the UI thread, so values the exporter reports from its worker
        ' thread are posted back here, where the progress bar may be set.
        Dim progress As New Progress(Of Integer)(Sub(value) ReportProgressBar.Value = value)

        Try
            ReportProgressBar.Value = 0
            ReportProgressBar.Visibility = Visibility.Visible
            Cursor = Cursors.Wait
            ' The export runs on a thread-pool thread so the window stays responsive; Await
            ' resumes on the UI thread, and any exporter exception is rethrown here and reported
            ' by the catch.
            Await Task.Run(Sub() FhxComparisonHtmlExporter.Export(_baseline, _current, _allResults, dialog.FileName, progress))
            MessageBox.Show(Me, "HTML report created successfully.", "DVCompare", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "Could not create HTML report:" & Environment.NewLine & Environment.NewLine & ex.Message, "DVCompare", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Cursor = Cursors.Arrow
            ' Runs after success or failure, restoring the cursor and hiding the bar.
            ReportProgressBar.Visibility = Visibility.Collapsed
        End Try
    End Sub

    Private Async Sub ExportExcel_Click(sender As Object, e As RoutedEventArgs)
        If _baseline Is Nothing OrElse _current Is Nothing OrElse _allResults Is Nothing Then
            MessageBox.Show(Me, "Run a comparison first.", "DVCompare", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim dialog As New SaveFileDialog With {
            .Title = "Export DVCompare Excel report",
            .Filter = "Excel Workbook (*.xlsx)|*.xlsx",
            .DefaultExt = ".xlsx",
            .AddExtension = True,
            .FileName = Path.GetFileNameWithoutExtension(_currentPath) & ".xlsx"
        }

        If dialog.ShowDialog(Me) <> True Then Return

        Dim progress As New Progress(Of Integer)(Sub(value) ReportProgressBar.Value = value)

        Try
            ReportProgressBar.Value = 0
            ReportProgressBar.Visibility = Visibility.Visible
            Cursor = Cursors.Wait
            ' Same flow as the HTML export; only the exporter, file filter and argument order
            ' differ.
            Await Task.Run(Sub() FhxComparisonExcelExporter.Export(dialog.FileName, _baseline, _current, _allResults, progress))
            MessageBox.Show(Me, "Excel report created successfully.", "DVCompare", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "Could not create Excel report:" & Environment.NewLine & Environment.NewLine & ex.Message, "DVCompare", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Cursor = Cursors.Arrow
            ReportProgressBar.Visibility = Visibility.Collapsed
        End Try
    End Sub

    Private Sub About_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim dialog As New AboutWindow With {.Owner = Me}
            dialog.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(Me, AppInfo.GetAppVersionString() & Environment.NewLine & "About dialog is unavailable." & Environment.NewLine & ex.Message, "About DVCompare", MessageBoxButton.OK, MessageBoxImage.Information)
            ' The full exception text, including the stack trace, is copied so it can be pasted
            ' elsewhere.
            Clipboard.SetText(ex.ToString())
        End Try
    End Sub
End Class
End Namespace
