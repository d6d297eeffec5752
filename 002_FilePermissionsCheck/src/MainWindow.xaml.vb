' Lets a user choose directories, scan the files in them for permission findings on a background
' thread, and then review, tick, copy, export or fix the results. StartReport copies the window's
' options into the settings of the one shared reporter, disables most ribbon groups and starts a
' worker thread that runs the scan. The reporter's events arrive on that worker thread, and each
' handler re-invokes itself through the Dispatcher, so the result and log collections bound to the
' two grids are only changed on the UI thread. When the worker ends, ReportFinished re-enables the
' window and shows a summary. Each result row has an IsChecked flag that is separate from grid
' selection; the click, key and menu handlers flip it and then recount it for the status label.
Imports Prinovan.FilePermissions
Imports PrinovanWpfCommon = Prinovan.WpfCommon
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
''' <summary>
''' The main window for the GUI
''' </summary>
''' <remarks></remarks>
Public Class MainWindow
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its DirectoryUpdate,
    ''' InformationalUpdate and ResultFound events. The same instance is reused for every run, and
    ''' StartReport calls Reset on it before changing its settings.
    ''' </summary>
    Private WithEvents _Reporter As New FilePermissionReporter
    ''' <summary>A list of all results to be displayed on the screen, bound to the ResultsGrid control</summary>
    ''' <remarks></remarks>
    Private _Results As New ObservableCollection(Of FileResultVM)
    ''' <summary>The number of subfolder levels to recurse down to</summary>
    ''' <remarks></remarks>
    Private _SubLevelCount As Integer = 0


    Private Sub ResultFound(ByVal Result As FileResult)
        _Results.Add(New FileResultVM(Result))
    End Sub

    ''' <summary>
    ''' Runs once the window has loaded. It names the UI thread, optionally turns on debug logging,
    ''' and only then binds both grids to their backing collections.
    ''' </summary>
    Private Sub XamRibbonWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            'Set the UI thread name so it can be identified and debug output can be filtered correctly
            System.Threading.Thread.CurrentThread.Name = "UI_THREAD"

            ' The switch is matched case-insensitively, so "/DEBUG" or "/Debug" also turns on
            ' logging to a file under the user's roaming application data folder.
            If Environment.GetCommandLineArgs.Contains("/debug", StringComparer.OrdinalIgnoreCase) Then
                Prinovan.FilePermissions.Log.DebugEnabled = True
                Prinovan.FilePermissions.Log.LogPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ExampleVendor\FilePermissionsCheck\DebugLog.txt")
                Prinovan.FilePermissions.Log.WriteDebugEntry("####### GUI Launched #######")
            End If

            ' Both grids are bound directly to the ObservableCollections, so any later Add or
            ' Clear on those collections updates the grids. Those changes must therefore happen on
            ' the UI thread.
            ResultsGrid.ItemsSource = _Results
            LogGrid.ItemsSource = _ActivityLog

        Catch ex As Exception
            MessageBox.Show(Me, "Unexpected error loading window: " & vbNewLine & ex.ToString, "Unexpected Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ExitBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExitBtn.Click
        Me.Close()
    End Sub

    Private Sub SelectHighlightedRightClickItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles SelectHighlightedRightClickItem.Click
        ' Works on the rows the grid has highlighted, not on the IsChecked flags. It turns
        ' highlighted rows into ticked rows and never unticks any.
        If ResultsGrid.SelectionSettings IsNot Nothing AndAlso ResultsGrid.SelectionSettings.SelectedRows IsNot Nothing Then
            For Each r In ResultsGrid.SelectionSettings.SelectedRows
                If r.Data IsNot Nothing Then CType(r.Data, FileResultVM).IsChecked = True
            Next
        End If

        UpdateSelectedCountLbl()
    End Sub

    Private Sub SelectAllRightClickItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles SelectAllRightClickItem.Click
        SelectAllRows()
    End Sub

    ''' <summary>
    ''' Ticks every row the grid holds, then refreshes the count label so the label matches the
    ''' flags.
    ''' </summary>
    Private Sub SelectAllRows()
        For Each r In ResultsGrid.Rows
            If r.Data IsNot Nothing Then CType(r.Data, FileResultVM).IsChecked = True
        Next

        UpdateSelectedCountLbl()
    End Sub

    Private Sub DeselectAllRows()
        For Each r In ResultsGrid.Rows
            If r.Data IsNot Nothing Then CType(r.Data, FileResultVM).IsChecked = False
        Next

        ' Clearing the active cell also means a later Copy Cell has nothing to copy until a cell
        ' is clicked again.
        ResultsGrid.ActiveCell = Nothing

        UpdateSelectedCountLbl()
    End Sub

    Private Sub DeselectAllRightClickItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles DeselectAllRightClickItem.Click
        DeselectAllRows()
    End Sub

    Private Sub ResultsGrid_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles ResultsGrid.PreviewKeyDown
        ' Space toggles each highlighted row on its own, so a mix of ticked and unticked rows ends
        ' up inverted rather than all the same. Marking the key handled stops the grid from also
        ' acting on it.
        If e.Key = Input.Key.Space Then
            e.Handled = True
            If ResultsGrid.SelectionSettings IsNot Nothing AndAlso ResultsGrid.SelectionSettings.SelectedRows IsNot Nothing Then
                For Each r In ResultsGrid.SelectionSettings.SelectedRows
                    If r.Data IsNot Nothing Then CType(r.Data, FileResultVM).IsChecked = Not CType(r.Data, FileResultVM).IsChecked
                Next
            End If

            UpdateSelectedCountLbl()
        End If
    End Sub

    Private Sub ResultsGrid_CellDoubleClicked(sender As Object, e As Infragistics.Controls.Grids.CellClickedEventArgs) Handles ResultsGrid.CellDoubleClicked
        Try
            ' A double click on any column flips the row's tick, unlike the single click handler
            ' further down, which reacts only in the IsChecked column.
            If e.Cell IsNot Nothing AndAlso e.Cell.Row IsNot Nothing AndAlso e.Cell.Row.Data IsNot Nothing Then CType(e.Cell.Row.Data, FileResultVM).IsChecked = Not CType(e.Cell.Row.Data, FileResultVM).IsChecked
            UpdateSelectedCountLbl()

        Catch ex As Exception
            MessageBox.Show("Error selecting row: " & ex.Message, "Error Selecting Row", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    Private Sub CopyCellRightClickItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles CopyCellRightClickItem.Click
        If ResultsGrid.ActiveCell IsNot Nothing Then
            Try
                Dim Row As FileResultVM = CType(ResultsGrid.ActiveCell.Row.Data, FileResultVM)
                Dim Content As String = String.Empty
                ' Column keys map to the view-model fields behind them. For example, the
                ' "DateCreated" column copies Data.Created as text. A column not listed leaves
                ' Content empty.
                Select Case ResultsGrid.ActiveCell.Column.Key
                    Case "Data.Path" : Content = Row.Data.Path
                    Case "Data.InheritsPermissions" : Content = Row.Data.InheritsPermissions
                    Case "DateCreated" : Content = Row.Data.Created.ToString
                    Case "DateModified" : Content = Row.Data.LastModified.ToString
                    Case "Data.Owner" : Content = Row.Data.Owner
                    Case "ResultReasonDisplayText" : Content = Row.ResultReasonDisplayText
                End Select

                ' Empty or blank content is not written, so the clipboard keeps whatever it held
                ' before.
                If Not String.IsNullOrWhiteSpace(Content) Then My.Computer.Clipboard.SetText(Content)

            Catch ex As Exception
                MessageBox.Show("Error copying cell contents to clipboard: " & ex.Message, "Error Copying Cell", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub ShowInExplorer_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ShowInExplorer.Click
        If ResultsGrid.SelectionSettings IsNot Nothing AndAlso ResultsGrid.SelectionSettings.SelectedRows IsNot Nothing Then
            For Each r In ResultsGrid.SelectionSettings.SelectedRows
                If r.Data IsNot Nothing Then
                    Try
                        ' Starts one explorer process for each highlighted row. The path is
                        ' wrapped in quotes after "/select," so paths with spaces select the right
                        ' file.
                        Process.Start("explorer.exe", "/select,""" & CType(r.Data, FileResultVM).Data.Path & """")
                    Catch ex As Exception
                        MessageBox.Show("Error opening explorer and selecting selected file: " & ex.Message, "Error Opening Explorer", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try

                End If
            Next
        End If
    End Sub

    Private Sub OpenExplorerProperties_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles OpenExplorerProperties.Click
        If ResultsGrid.SelectionSettings IsNot Nothing AndAlso ResultsGrid.SelectionSettings.SelectedRows IsNot Nothing Then
            For Each r In ResultsGrid.SelectionSettings.SelectedRows
                If r.Data IsNot Nothing Then
                    Try
                        ' Opens one properties window per highlighted row. An error on one row
                        ' shows a message and the loop goes on to the next row.
                        Prinovan.WindowsApi.NativeFileSystem.ShowExplorerProperties(CType(r.Data, FileResultVM).Data.Path)
                    Catch ex As Exception
                        MessageBox.Show("Error opening explorer properties window for selected file: " & ex.Message, "Error Opening Properties Window", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>Start generating a new report</summary>
    ''' <remarks></remarks>
    Private Sub StartReport()
        ' A run needs at least one directory. With none, nothing is reset and any earlier results
        ' stay on screen.
        If _FolderPaths Is Nothing OrElse _FolderPaths.Count = 0 Then
            MessageBox.Show("Please specify at least one directory to report on files in by using the Add Directory or Manage Directories buttons", "No Paths Specified", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
            ' Reset comes before the settings are written so the new options apply to this run.
            ' When neither radio button is checked, neither of the two "only find" flags is set
            ' here.
            _Reporter.Reset()
            _Reporter.Settings.SubLevelCount = _SubLevelCount
            _Reporter.Settings.GetOwners = GetOwnersChk.IsChecked
            If OnlyNotInheritingRadio.IsChecked Then
                _Reporter.Settings.OnlyFindNonInheriting = True
            ElseIf OnlyDifferentPermissionsRadio.IsChecked Then
                _Reporter.Settings.OnlyFindDifferentPermissions = True
            End If
            _Reporter.Settings.ThrottleCpu = ThrottleCpuChk.IsChecked
            _Reporter.Settings.IgnoreSystem = ExcludeSystemChk.IsChecked
            _Reporter.Settings.RaiseInformationalEvents = LogInformationalChk.IsChecked

            'Update UI elements
            ProgressAnimationItem.Visibility = Windows.Visibility.Visible
            StatusLbl.Visibility = Windows.Visibility.Visible
            StatusLbl.Text = "Starting report..."
            SelectedCountLbl.Text = "Running report..."
            CancelReportButton.Visibility = Windows.Visibility.Visible
            CancelReportButton.IsEnabled = True
            StartReportRibbonBtn.IsEnabled = False
            Me.TaskbarItemInfo.ProgressState = Shell.TaskbarItemProgressState.Indeterminate
            ' The error count restarts at zero for each run, because _Reporter_InformationalUpdate
            ' adds to it and ReportFinished reports it.
            _ErrorCount = 0
            ErrorCountLbl.Visibility = Windows.Visibility.Collapsed

            'Clear results from any previous run
            _Results.Clear()
            ' Clearing both collections here, on the UI thread, before the worker starts means no
            ' event from the new run can be lost to this clear.
            _ActivityLog.Clear()

            'Disable UI elements so you can't select more directories, run a report etc while it is running already
            For Each RG As Infragistics.Windows.Ribbon.RibbonGroup In ActionsRibbonTab.RibbonGroups
                ' Every Actions group is disabled, and every Home group except
                ' RunReportRibbonGroup, so directories and options can't change while the worker
                ' reads them. ReportFinished enables all of them again.
                RG.IsEnabled = False
            Next
            For Each RG As Infragistics.Windows.Ribbon.RibbonGroup In HomeRibbonTab.RibbonGroups
                If RG.Name <> "RunReportRibbonGroup" Then
                    RG.IsEnabled = False
                End If
            Next

            'Save the list of paths, so users can export a report on only these paths
            _LastFolderPaths.Clear()
            ' This copy is what ExportResults passes on as the report's directories. It keeps the
            ' list as it was when this run began, even if _FolderPaths changes later.
            _LastFolderPaths.AddRange(_FolderPaths)

            Dim t As New System.Threading.Thread(AddressOf RunReport_BG)
            ' As a background thread it does not keep the process alive once the window closes.
            ' Its name sits beside "UI_THREAD" so debug output can be told apart.
            t.IsBackground = True
            t.Name = "CHECK_PERMISSIONS"
            ' The live _FolderPaths list is passed as the Object parameter that RunReport_BG
            ' receives.
            t.Start(_FolderPaths)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. StartReport on the reporter blocks here for the whole scan and
    ''' raises its events on this thread.
    ''' </summary>
    Private Sub RunReport_BG(ByVal FolderPaths As Object)
        Dim ErrorMessage As String = String.Empty

        Try
            _Reporter.StartReport(FolderPaths)
        Catch ex As Exception
            ErrorMessage = ex.Message
            ' A fatal exception is also logged as an error entry. That handler marshals to the UI
            ' thread, so calling it from here is allowed.
            _Reporter_InformationalUpdate(Now, "Fatal error during report: " & ex.Message, True)
        Finally
            'Make sure updates always happen on the UI thread
            Me.Dispatcher.Invoke(New Action(Of String)(AddressOf ReportFinished), ErrorMessage)
        End Try
    End Sub

    Private Sub ReportFinished(ByVal ErrorMessage As String)
        ' If the window closed during the scan, its controls are no longer shown, so this method
        ' does nothing.
        If Me.IsLoaded Then
            'Don't do anything if GUI has already been closed
            For Each RG As Infragistics.Windows.Ribbon.RibbonGroup In ActionsRibbonTab.RibbonGroups
                RG.IsEnabled = True
            Next
            For Each RG As Infragistics.Windows.Ribbon.RibbonGroup In HomeRibbonTab.RibbonGroups
                RG.IsEnabled = True
            Next
            Me.ProgressAnimationItem.Visibility = Windows.Visibility.Collapsed
            Me.SelectionLabelItem.Visibility = Windows.Visibility.Visible
            Me.StatusLbl.Visibility = Windows.Visibility.Collapsed
            Me.CancelReportButton.Visibility = Windows.Visibility.Collapsed
            Me.StartReportRibbonBtn.IsEnabled = True
            Me.TaskbarItemInfo.ProgressState = Shell.TaskbarItemProgressState.None
            ' The label is set to a fixed zero rather than recounted with UpdateSelectedCountLbl.
            Me.SelectedCountLbl.Text = "0 files selected"

            ' A fatal error shows only its own message. A cancelled run shows nothing. Otherwise a
            ' summary appears, for example 1 error and 5 results gives "Report finished with 1
            ' error and found 5 results".
            If Not String.IsNullOrEmpty(ErrorMessage) Then
                MessageBox.Show("Fatal error encountered during report: " & ErrorMessage, "Fatal Error", MessageBoxButton.OK, MessageBoxImage.Error)
            ElseIf Not _Reporter.Cancelled Then
                Dim ErrorWord As String = "errors"
                Dim ResultsWord As String = "results"

                If _ErrorCount = 1 Then ErrorWord = "error"
                If _Results.Count = 1 Then ResultsWord = "result"

                MessageBox.Show("Report finished with " & _ErrorCount & " " & ErrorWord & " and found " & _Results.Count & " " & ResultsWord, "Operation Complete", MessageBoxButton.OK, MessageBoxImage.Information)
            End If

        End If

    End Sub

    Private Sub _Reporter_DirectoryUpdate(ByVal CurrentDirectory As String) Handles _Reporter.DirectoryUpdate
        ' Called from the worker thread, it re-invokes itself on the UI thread. Invoke waits, so
        ' the worker pauses until the label is updated.
        If Me.Dispatcher.CheckAccess = False Then
            Me.Dispatcher.Invoke(New Action(Of String)(AddressOf _Reporter_DirectoryUpdate), CurrentDirectory)
        Else
            If Me.IsLoaded Then Me.StatusLbl.Text = "Scanning files in " & CurrentDirectory
        End If
    End Sub

    Private Sub _Reporter_InformationalUpdate(ByVal TimeRaised As Date, ByVal Details As String, ByVal IsError As Boolean) Handles _Reporter.InformationalUpdate
        ' Uses the same self-marshalling pattern. Calls are made one at a time through Invoke, so
        ' log entries and the error count are applied in the order they were raised.
        If Me.Dispatcher.CheckAccess = False Then
            Me.Dispatcher.Invoke(New Action(Of Date, String, Boolean)(AddressOf _Reporter_InformationalUpdate), TimeRaised, Details, IsError)
        Else
            If Me.IsLoaded Then
                _ActivityLog.Add(New LogItemVM(TimeRaised, Details, IsError))
                If IsError Then
                    ' Each error entry adds one and rewrites the label. For example, the second
                    ' error shows "(2 errors)" and the first shows "(1 error)".
                    _ErrorCount += 1
                    Dim ErrorWord As String = "errors"
                    If _ErrorCount = 1 Then ErrorWord = "error"
                    Me.ErrorCountLbl.Text = "(" & _ErrorCount & " " & ErrorWord & ")"
                    Me.ErrorCountLbl.Visibility = Windows.Visibility.Visible
                End If
            End If
        End If
    End Sub

    ''' <summary>Called when the reporter raises a new result, so it can be added to the list for the UI to display</summary>
    ''' <param name="Result"></param>
    ''' <remarks></remarks>
    Private Sub _Reporter_ResultFound(ByVal Result As FileResult) Handles _Reporter.ResultFound
        ' Each result is wrapped in a FileResultVM on the UI thread, so the bound grid sees it at
        ' once. Results that arrive after the window has closed are dropped.
        If Me.Dispatcher.CheckAccess = False Then
            Me.Dispatcher.Invoke(New Action(Of FileResult)(AddressOf _Reporter_ResultFound), Result)
        Else
            If Me.IsLoaded Then _Results.Add(New FileResultVM(Result))
        End If
    End Sub
    
    Private Sub ResultsGrid_CellClicked(sender As Object, e As Infragistics.Controls.Grids.CellClickedEventArgs) Handles ResultsGrid.CellClicked
        Try
            ' Only a click in the IsChecked column flips the tick, so clicks in other columns just
            ' select the row.
            If e.Cell IsNot Nothing AndAlso e.Cell.Column IsNot Nothing AndAlso e.Cell.Column.Key = "IsChecked" Then
                CType(e.Cell.Row.Data, FileResultVM).IsChecked = Not CType(e.Cell.Row.Data, FileResultVM).IsChecked
                UpdateSelectedCountLbl()
            End If
        Catch ex As Exception
            MessageBox.Show("Error marking row as selected: " & ex.Message, "Error Selecting Row", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Counts ticked rows by walking the grid rows. For example, 5 rows with 2 ticked show "2 files
    ''' selected". Any exception is written to the debug log and shown as a message in the label.
    ''' </summary>
    Private Sub UpdateSelectedCountLbl()
        Try
            Dim SelCount As Integer = 0
            If ResultsGrid.Rows IsNot Nothing Then
                For Each r In ResultsGrid.Rows
                    If r.Data IsNot Nothing AndAlso CType(r.Data, FileResultVM).IsChecked Then SelCount += 1
                Next
            End If

            Me.SelectedCountLbl.Text = SelCount.ToString & " files selected"
        Catch ex As Exception
            Prinovan.FilePermissions.Log.WriteDebugEntry("Error getting selected row count: " & ex.Message)
            Me.SelectedCountLbl.Text = "Error getting selected file count"
        End Try

    End Sub

    Private Sub StartReportRibbonBtn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles StartReportRibbonBtn.Click
        StartReport()
    End Sub

    Private Sub CancelReportButton_Click(ByVal sender As Object, e As System.Windows.RoutedEventArgs) Handles CancelReportButton.Click
        ' Cancel is requested only once. Disabling the button stops repeat clicks while the worker
        ' winds down. ReportFinished later hides the button, and StartReport enables it again.
        If Not _Reporter.Cancelled Then
            _Reporter.Cancel()
            Me.CancelReportButton.IsEnabled = False
        End If
    End Sub

    Private Sub SelectDirectoryBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles SelectDirectoryBtn.Click
        Dim Dlg As New AddDirectoryDialog
        Dim Res As Boolean? = Dlg.ShowDialog

        If Res = True Then
            ' List.Contains compares strings exactly, so "C:\Data" and "c:\data" would both be
            ' added.
            If Not _FolderPaths.Contains(Dlg.SelectedPath) Then
                _FolderPaths.Add(Dlg.SelectedPath)
            Else
                MessageBox.Show("The specified directory already exists in the list of target directories", "Duplicate Entry", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End If

        ' Runs even if the dialog was cancelled, which is harmless because it only rebuilds the
        ' label and tooltip from _FolderPaths.
        UpdateSelectedDirectoryCountLbl()
    End Sub

    Private Sub UpdateSelectedDirectoryCountLbl()
        ' Only a count of exactly 1 uses the singular, so zero shows "0 directories selected".
        If _FolderPaths.Count = 1 Then
            Me.SelectedDirectoryCountLbl.Caption = "1 directory selected"
        Else
            Me.SelectedDirectoryCountLbl.Caption = _FolderPaths.Count & " directories selected"
        End If

        Dim C As New StackPanel
        If _FolderPaths.Count = 0 Then
            C.Children.Add(New TextBlock With {.Text = "No directories selected"})
        Else
            For Each p In _FolderPaths
                ' Each path is shortened by the helper with a length argument of 40, wraps if
                ' still long, and is followed by a separator line in the screen tip.
                C.Children.Add(New TextBlock With {.Text = PrinovanWpfCommon.UiHelpers.GetShortPathString(p, 40), .TextWrapping = TextWrapping.Wrap})
                C.Children.Add(New TextBlock With {.Text = "---------------------"})
            Next
        End If

        Me.SelectedDirectoryCountLbl.ToolTip = New Infragistics.Windows.Ribbon.XamRibbonScreenTip With {.Content = C, .Header = "Selected Directories", .FooterSeparatorVisibility = Visibility.Collapsed}
    End Sub

    Private Sub CopyLogRowMenuItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles CopyLogRowMenuItem.Click
        If LogGrid.ActiveCell IsNot Nothing Then
            Try
                Dim R As LogItemVM = CType(LogGrid.ActiveCell.Row.Data, LogItemVM)
                ' Copies the active log row as its time and details joined by " | ".
                My.Computer.Clipboard.SetText(R.RaisedAt & " | " & R.Details)
            Catch ex As Exception
                MessageBox.Show("Error setting clipboard text: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub ExportLogMenuItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExportLogMenuItem.Click
        ExportActivityLog()
    End Sub

    Private Sub ExportLogBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExportLogBtn.Click
        ExportActivityLog()
    End Sub

    Private Sub ExportActivityLog()
        ' Export is refused while a scan runs, because _ActivityLog is still being added to from
        ' the worker's events.
        If _Reporter.Running Then
            NotAvailableWhileRunning()
        Else
            Dim sd As New Microsoft.Win32.SaveFileDialog
            sd.Filter = "CSV Files (*.csv)|*.csv"
            sd.FileName = "File Permissions Check Log.csv"
            If sd.ShowDialog Then
                Try
                    ' FileMode.Create overwrites an existing file of the same name.
                    Using fs As New IO.FileStream(sd.FileName, IO.FileMode.Create)
                        Using sw As New IO.StreamWriter(fs, System.Text.Encoding.UTF8)
                            sw.WriteLine("""Time"",""Type"",""Details""")

                            For i = 0 To _ActivityLog.Count - 1
                                ' Every field is quoted, and quotes inside Details are doubled as
                                ' CSV needs. For example, Access "denied" is written as "Access
                                ' ""denied""". Time uses the current culture's date format.
                                sw.WriteLine("""" & _ActivityLog.Item(i).RaisedAt.ToString & """,""" & _ActivityLog.Item(i).TypeDisplayText & """,""" & _ActivityLog.Item(i).Details.Replace("""", """""") & """")
                            Next
                        End Using
                    End Using

                    MessageBox.Show("Log exported to file successfully", "Success", MessageBoxButton.OK, MessageBoxImage.Information)
                Catch ex As Exception
                    MessageBox.Show("Error exporting log to file: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        End If
    End Sub

    Private Sub ManageDirectoriesBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ManageDirectoriesBtn.Click
        Dim Dlg As New ManageDirectoriesDialog
        ' The dialog starts from the current paths, level limit and system-exclusion choice. They
        ' are taken back only when it returns True.
        Dlg.SelectedPaths = _FolderPaths
        Dlg.LimitLevels = _SubLevelCount
        Dlg.ExcludeSystem = ExcludeSystemChk.IsChecked
        Dim Res As Boolean? = Dlg.ShowDialog

        If Res = True Then
            ExcludeSystemChk.IsChecked = Dlg.ExcludeSystem
            _SubLevelCount = Dlg.LimitLevels
            ' The list is cleared and refilled rather than replaced, so the _FolderPaths object
            ' itself stays the same.
            _FolderPaths.Clear()
            _FolderPaths.AddRange(Dlg.SelectedPaths)
            UpdateSelectedDirectoryCountLbl()
        End If
    End Sub

    Private Sub NotAvailableWhileRunning()
        MessageBox.Show("Please wait until the current report has completed, or click the Cancel button to cancel the report", "Operation Not Available", MessageBoxButton.OK, MessageBoxImage.Warning)
    End Sub

    Private Sub CheckForUpdatesBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles CheckForUpdatesBtn.Click
        CheckForUpdates()
    End Sub

    Private Sub CheckForUpdates()
        Try
            ' The update check gets the product name, the running assembly version and the two
            ' addresses held in AppInfo.
            Dim UpdateMan As New Prinovan.Updater.UpdateManager(AppInfo.PRODUCT_NAME, My.Application.Info.Version, AppInfo.LATEST_VERSION_URL, AppInfo.DOWNLOAD_URL)
            UpdateMan.CheckForUpdatesWithProgressWindow(True)
        Catch ex As Exception
            MessageBox.Show("Error checking for updates: " & ex.Message & vbNewLine & vbNewLine & "If you access the internet through a proxy server, click the Configure Proxy Settings button and enter the required details there", "Error Checking For Updates", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub FeedbackBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles FeedbackBtn.Click
        Try
            ' Opens the default mail handler with the running version in the subject. If no
            ' handler is registered, Process.Start throws and the message box is shown instead.
            Process.Start("mailto:support@examplevendor.example?Subject=File Permissions Check Feedback (Version: " & My.Application.Info.Version.ToString & ")")
        Catch ex As Exception
            MessageBox.Show("Unable to create email message, please manually send your feedback support@examplevendor-uk.example", "Error Creating Email", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    Private Sub ConfigProxyBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ConfigProxyBtn.Click
        Prinovan.Updater.UpdateManager.ShowProxySettingsDialog()
    End Sub

    Private Sub AboutBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles AboutBtn.Click
        Dim AboutWin As New AboutWindow
        AboutWin.Show()
    End Sub

    Private Sub WebsiteLnk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles WebsiteLnk.Click
        Try
            ' Opens the product page in the default browser. If no browser can be started, the
            ' user is asked to go there by hand.
            Process.Start("http://www.examplevendor.example/Software.html")
        Catch ex As Exception
            MessageBox.Show("Error launching web browser, please manually navigate to www.examplevendor-uk.example", "Error Launching Browser", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Does the same as WebsiteLnk_Click for the ribbon button.
    ''' </summary>
    Private Sub WebsiteBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles WebsiteBtn.Click
        Try
            Process.Start("http://www.examplevendor.example/Software.html")
        Catch ex As Exception
            MessageBox.Show("Error launching web browser, please manually navigate to www.examplevendor-uk.example", "Error Launching Browser", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Try
    End Sub

    Private Sub ExportCsvBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExportCsvBtn.Click
        ' The toolbar offers both formats. The right-click menu item further down always exports
        ' CSV.
        ExportResults(Exporter.ExportFormat.CSV)
    End Sub

    Private Sub ExportHtmlBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExportHtmlBtn.Click
        ExportResults(Exporter.ExportFormat.HTML)
    End Sub

    Private Sub ExportResults(ByVal Format As Exporter.ExportFormat)
        ' With no results there is nothing to export, so the export window is not opened.
        If _Results Is Nothing OrElse _Results.Count = 0 Then
            MessageBox.Show("Please run a report that generates at least one result before attempting to export results", "No Results To Export", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
            Dim ExportWin As New ExportWindow
            ' ExportWindow is shown modelessly and can stay open while a new run clears _Results,
            ' so it gets its own list of the current results.
            ExportWin.Results = _Results.ToList
            ExportWin.Format = Format
            ' A copy too, as the next StartReport clears and refills _LastFolderPaths.
            ExportWin.Directories = _LastFolderPaths.ToList
            ExportWin.Show()
        End If
    End Sub

    Private Sub FixPermissionsBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles FixPermissionsBtn.Click
        FixPermissions()
    End Sub

    Private Sub ExportRightClickItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ExportRightClickItem.Click
        ExportResults(Exporter.ExportFormat.CSV)
    End Sub

    Private Sub FixPermissionsRightClickItem_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles FixPermissionsRightClickItem.Click
        FixPermissions()
    End Sub

    ''' <summary>
    ''' Collects the FileResult of every ticked view-model from _Results, not from the grid's
    ''' highlight, and then opens the fix window.
    ''' </summary>
    Private Sub FixPermissions()
        Try
            Dim SelectedFiles As New List(Of FileResult)
            For Each R In _Results
                If R.IsChecked Then SelectedFiles.Add(R.Data)
            Next

            ' With nothing ticked, a message is shown and no window opens.
            If SelectedFiles.Count = 0 Then
                MessageBox.Show("Please select at least one file by checking the checkbox in the Selected column", "No Files Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                Dim FixPermissionsWin As New FixPermissionsWindow
                FixPermissionsWin.SelectedFiles = SelectedFiles
                ' ShowDialog keeps the main window blocked until the fix window closes.
                FixPermissionsWin.ShowDialog()
            End If
        Catch ex As Exception
            MessageBox.Show("Error getting selected items: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>Note that only one folder path is specified on the command line, interactive mode uses a list</summary>
    ''' <remarks></remarks>
    Private _FolderPaths As New List(Of String)
    ''' <summary>
    ''' Log entries for the current run, bound to LogGrid. Entries are added only on the UI thread,
    ''' through _Reporter_InformationalUpdate, and cleared by StartReport.
    ''' </summary>
    Private _ActivityLog As New ObservableCollection(Of LogItemVM)
    ''' <summary>
    ''' Counts error entries for the current run. It feeds both the live label and the final
    ''' summary.
    ''' </summary>
    Private _ErrorCount As Integer = 0
    ''' <summary>
    ''' Holds the directories of the most recent run, which ExportResults gives to the export
    ''' window.
    ''' </summary>
    Private _LastFolderPaths As New List(Of String)

End Class
