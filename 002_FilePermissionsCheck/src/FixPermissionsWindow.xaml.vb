' Runs an inherit-permissions pass over a caller-supplied list of files on a background thread and
' shows each step in a log grid. The worker calls PermissionManager.SetFileToInherit for each path
' and sends every log entry back to the UI thread through Dispatcher.Invoke, where it is appended
' to the collection bound to the grid. A shared _Cancelled flag, set by the Cancel button or by
' closing the window, is checked before each file. When the loop ends, FixPermissionsFinished
' moves to the UI thread, resets the buttons and reports a summary. The log can then be copied
' cell by cell or exported to CSV.
Imports Prinovan.FilePermissions
Imports Prinovan.WpfCommon
Imports Microsoft.Win32
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Windows

Public Class FixPermissionsWindow
    '******************************************************************************
    ' PURPOSE: Displays activity of the FIX_PERMISSIONS process that updates permissions
    '          Updates files and allows the user to export and see log results
    '******************************************************************************

    Private _SelectedFiles As List(Of FileResult)
    ''' <summary>
    ''' Written on the UI thread and read by the worker before each file. It is never reset, and
    ''' Start is disabled once a run begins, so each window instance performs one run.
    ''' </summary>
    Private _Cancelled As Boolean = False
    ''' <summary>
    ''' Bound to ResultsGrid in Window_Loaded and also the source for the CSV export. Items are only
    ''' added on the UI thread, through AddLogItem.
    ''' </summary>
    Private _LogResults As New ObservableCollection(Of FixActivityLogItem)

    ''' <summary>
    ''' The files to have their permissions changed
    ''' </summary>
    Public Property SelectedFiles() As List(Of FileResult)
        Get
            Return _SelectedFiles
        End Get
        Set(ByVal value As List(Of FileResult))
            _SelectedFiles = value
        End Set
    End Property

#Region "SUBS"
    ''' <summary>
    ''' Maps the active cell's column key to the matching log item field. An unrecognised key leaves
    ''' CopyString empty, so nothing is copied.
    ''' </summary>
    Private Sub CopyCellRightClickItem_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        '******************************************************************************
        ' PURPOSE: Copies a cells contents to the clipboard
        ' DATE MODIFIED: 
        '    08/28/14: created
        '******************************************************************************

        If ResultsGrid.ActiveCell IsNot Nothing Then
            Try
                Dim LogItem As FixActivityLogItem = CType(ResultsGrid.ActiveCell.Row.Data, FixActivityLogItem)
                Dim CopyString As String = String.Empty

                Select Case ResultsGrid.ActiveCell.Column.Key
                    Case "TimeRaised"
                        CopyString = LogItem.TimeRaised.ToString
                    Case "Details"
                        CopyString = LogItem.Details
                    Case "StatusType"
                        CopyString = LogItem.StatusType
                    Case "FilePath"
                        CopyString = LogItem.FilePath
                End Select

                ' Empty or whitespace-only values are skipped rather than placed on the clipboard.
                If Not String.IsNullOrWhiteSpace(CopyString) Then
                    My.Computer.Clipboard.SetText(CopyString)
                End If

            Catch ex As Exception
                MessageBox.Show("Error copying cell contents to clipboard: " & ex.Message, "Error Copying Cell", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub CancelBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelBtn.Click
        '******************************************************************************
        ' PURPOSE: Cancels the fix operation
        ' DATE MODIFIED: 
        '    08/25/14: created
        '******************************************************************************

        _Cancelled = True
        ' The worker only sees the flag at the top of its loop, so the file currently being
        ' processed finishes before the run stops.
        CancelBtn.IsEnabled = False
    End Sub

    Private Sub CloseBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CloseBtn.Click
        '******************************************************************************
        ' PURPOSE: Closes the window
        ' DATE MODIFIED: 
        '    08/25/14: created
        '******************************************************************************

        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' Setting the flag makes the worker stop at its next file check. AddLogItem and
    ''' FixPermissionsFinished check IsLoaded, so they skip UI work once the window is gone.
    ''' </summary>
    Private Sub FixPermissionsWindow_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        '******************************************************************************
        ' PURPOSE: Handles any cleanup work before closing the window
        ' DATE MODIFIED: 
        '    08/25/14: created
        '******************************************************************************

        'set cancelled to try to cancel any process that might still be running
        _Cancelled = True

    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        '******************************************************************************
        ' PURPOSE: Loads any data into controls on the window
        ' DATE MODIFIED: 
        '    08/25/14: created
        '******************************************************************************

        ResultsGrid.ItemsSource = _LogResults
        ' SelectedFiles must be assigned before the window loads, because Count is read here and
        ' again throughout the run.
        SelectedCountLbl.Text = SelectedFiles.Count & " file(s) selected"

    End Sub

    Private Sub StartBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles StartBtn.Click
        '******************************************************************************
        ' PURPOSE: Starts the process of updating permissions (occurs in separate thread)
        ' DATE MODIFIED: 
        '    08/25/14: created
        '******************************************************************************

        StartBtn.IsEnabled = False
        ' Export is enabled as soon as the run starts, so a partial log can be saved mid-run.
        ExportLogBtn.IsEnabled = True
        CloseBtn.Visibility = Windows.Visibility.Collapsed
        CancelBtn.Visibility = Windows.Visibility.Visible

        'start progress bar
        TaskbarItemInfo.ProgressState = Windows.Shell.TaskbarItemProgressState.Indeterminate

        'create a separate thread for fixing permissions
        Dim TheThread As New Thread(AddressOf FixPermissions)
        ' A background thread does not keep the process alive if the application exits while files
        ' are still being processed.
        TheThread.IsBackground = True
        TheThread.Name = "FIX_PERMISSIONS"
        ' IsChecked is a nullable Boolean boxed into the Object parameter. The worker converts it
        ' with CBool, and a Nothing value becomes False.
        TheThread.Start(InheritAndRemoveExplicitRadio.IsChecked) 'run on a separate thread


    End Sub

    ''' <summary>
    ''' Takes Object because it is started through a ParameterizedThreadStart. The value says
    ''' whether explicit permissions are removed while inheritance is applied.
    ''' </summary>
    Private Sub FixPermissions(ByVal RemoveExisting As Object)
        '******************************************************************************
        ' PURPOSE: Fixes permissions on the specified files
        ' DATE MODIFIED: 
        '    08/25/14: created
        '******************************************************************************

        Dim ErrorMsg As String = String.Empty
        Dim SuccessCount As Integer = 0

        Try

            ' Each file has its own Try, so one failure is logged as an Error entry and the loop
            ' continues. The outer Catch only sees failures outside that block, which then count
            ' as a fatal error.
            For Each resultItem In SelectedFiles
                If _Cancelled Then
                    'if user cancels, stop work
                    Me.Dispatcher.Invoke(New Action(Of FixActivityLogItem)(AddressOf AddLogItem), New FixActivityLogItem(Now, "N/A", "Informational", "User cancelled operation"))
                    ' Exit Sub inside the Try still runs the Finally block, so the summary is
                    ' shown with the count reached so far.
                    Exit Sub
                End If

                Try
                    ' Dispatcher.Invoke is synchronous, so the worker waits until the UI has
                    ' appended the entry. The log order therefore matches the processing order.
                    Me.Dispatcher.Invoke(New Action(Of FixActivityLogItem)(AddressOf AddLogItem), New FixActivityLogItem(Now, resultItem.Path, "Informational", "Updating permissions..."))
                    PermissionManager.SetFileToInherit(resultItem.Path, CBool(RemoveExisting))
                    SuccessCount += 1
                    Me.Dispatcher.Invoke(New Action(Of FixActivityLogItem)(AddressOf AddLogItem), New FixActivityLogItem(Now, resultItem.Path, "Informational", "Successfully updated permissions"))
                Catch ex As Exception
                    Me.Dispatcher.Invoke(New Action(Of FixActivityLogItem)(AddressOf AddLogItem), New FixActivityLogItem(Now, resultItem.Path, "Error", "Error updating permissions: " & ex.Message))
                End Try

            Next
        Catch ex As Exception
            ErrorMsg = ex.Message
        Finally
            ' Runs on the worker thread, so FixPermissionsFinished first takes its Else branch to
            ' marshal itself onto the UI thread.
            FixPermissionsFinished(ErrorMsg, SuccessCount)
        End Try

    End Sub

    Private Sub FixPermissionsFinished(ByVal ErrorMessage As String, ByVal SuccessCount As Integer)
        '******************************************************************************
        ' PURPOSE: Handles cleanup after completely updating permissions
        ' DATE MODIFIED: 
        '    08/25/14: created
        '******************************************************************************

        If Me.Dispatcher.CheckAccess Then

            ' If the window was closed during the run, the buttons and the message box are skipped
            ' entirely.
            If Me.IsLoaded Then
                TaskbarItemInfo.ProgressState = Windows.Shell.TaskbarItemProgressState.None
                StartBtn.Visibility = Windows.Visibility.Collapsed
                CancelBtn.Visibility = Windows.Visibility.Collapsed
                CloseBtn.Visibility = Windows.Visibility.Visible
                CloseBtn.Content = "Close"

                ' Cancellation takes precedence over a fatal error, and both take precedence over
                ' the counts. For example, 10 selected files with 7 successes and 3 caught errors
                ' reach the last branch and report 7/10.
                If _Cancelled Then
                    MessageBox.Show("Operation cancelled. " & SuccessCount & " files were modified before cancellation", "Operation Cancelled", MessageBoxButton.OK, MessageBoxImage.Information)
                ElseIf Not String.IsNullOrEmpty(ErrorMessage) Then
                    MessageBox.Show("Fatal error encountered: " & ErrorMessage & vbCrLf & vbCrLf & SuccessCount & " files were modified before this error was encountered", "Fatal Error", MessageBoxButton.OK, MessageBoxImage.Error)
                ElseIf SuccessCount = SelectedFiles.Count Then
                    MessageBox.Show("All files successfully updated", "Operation Completed Successfully", MessageBoxButton.OK, MessageBoxImage.Information)
                Else
                    MessageBox.Show(SuccessCount & "/" & SelectedFiles.Count & " files were updated successfully. Please review the activity log for more details on any errors encountered and the files that they were encountered on", "Errors Encountered", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If

            End If

        Else
            ' Re-invokes itself on the UI thread with the same arguments. On that second call
            ' CheckAccess returns True and the first branch runs.
            Me.Dispatcher.Invoke(New Action(Of String, Integer)(AddressOf FixPermissionsFinished), ErrorMessage, SuccessCount)
        End If
    End Sub

    Private Sub AddLogItem(ByVal LogItem As FixActivityLogItem)
        '******************************************************************************
        ' PURPOSE: Adds activity to the fix permission log
        ' DATE MODIFIED: 
        '    08/25/14: created
        '******************************************************************************

        If Me.IsLoaded Then _LogResults.Add(LogItem)

    End Sub

    Private Sub ExportLogBtn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ExportLogBtn.Click
        '******************************************************************************
        ' PURPOSE: Exports the activity log to file
        ' DATE MODIFIED: 
        '    08/25/14: created
        '******************************************************************************

        'get filename
        Try
            Dim dialog As New SaveFileDialog
            dialog.Filter = "CSV Files (*.csv)|*.csv"

            ' ShowDialog returns a nullable Boolean, and If treats both False and Nothing as a
            ' cancelled save.
            If dialog.ShowDialog() Then

                'create file
                Using file As New StreamWriter(dialog.FileName, False, Encoding.UTF8)
                    file.WriteLine("""Time"",""Type"",""File"",""Message""")

                    ' This loop runs on the UI thread, and the worker only adds entries through
                    ' Dispatcher.Invoke. Those additions therefore wait until the export finishes.
                    For Each item In _LogResults
                        ' Every field is wrapped in double quotes. Quotes inside FilePath and
                        ' Details are doubled, so a path a"b is written as "a""b". The time and
                        ' status values are written as they are.
                        file.WriteLine("""" & item.TimeRaised.ToString & """,""" & item.StatusType & """,""" & item.FilePath.Replace("""", """""") & """,""" & item.Details.Replace("""", """""") & """")
                    Next

                End Using

                MessageBox.Show("Log exported to file successfully", "Log Export Complete", MessageBoxButton.OK, MessageBoxImage.Information)

            End If

        Catch ex As Exception
            MessageBox.Show("Error saving activity log to file: " & ex.Message, "Error Saving Results", MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub
#End Region

#Region "EVENTS"

    ''' <summary>
    ''' Builds a plain list of paths from the selected FileResult items and shows them in a modal
    ''' window.
    ''' </summary>
    Private Sub ViewFilesLnk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        '******************************************************************************
        ' PURPOSE: Shows a window listing the files selected for update
        ' DATE MODIFIED: 
        '    08/25/14: created
        '******************************************************************************

        'create file list
        Dim fileList As New List(Of String)
        For Each selectedFile In SelectedFiles
            fileList.Add(selectedFile.Path)
        Next

        'create window
        Dim viewSelectedFilesWnd As New ViewSelectedFilesWindow
        viewSelectedFilesWnd.FileList = fileList
        viewSelectedFilesWnd.ShowDialog()

    End Sub

#End Region

End Class
