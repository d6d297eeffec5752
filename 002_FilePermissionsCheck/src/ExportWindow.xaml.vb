' The window configures and runs an export of scan results. The caller must set Results, Format
' and Directories before showing it, because Window_Loaded reads them to build six checked column
' choices, set the title and count the checked results. OK gathers the checked columns and, after
' a save dialog, the results to include. It then disables the inputs and passes everything to
' DoExport on a background thread. DoExport calls Exporter.ExportResults and always returns to
' ExportFinished on the UI thread, which either closes the window or re-enables the inputs.
Imports System.Windows
Imports Prinovan.FilePermissions

Public Class ExportWindow
    ''' <summary>
    ''' Bound to the list box; OKBtn_Click reads each entry's IsChecked to decide which columns are
    ''' exported.
    ''' </summary>
    Private _Columns As New List(Of SelectableColumnVM)

    Public Property Results As List(Of FileResultVM)

    Public Property Format As Exporter.ExportFormat

    Public Property Directories As List(Of String)

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        _Columns.Add(New SelectableColumnVM(ExportColumn.ColumnType.Path, True))
        _Columns.Add(New SelectableColumnVM(ExportColumn.ColumnType.AccessStatus, True))
        _Columns.Add(New SelectableColumnVM(ExportColumn.ColumnType.Owner, True))
        _Columns.Add(New SelectableColumnVM(ExportColumn.ColumnType.ShareStatus, True))
        _Columns.Add(New SelectableColumnVM(ExportColumn.ColumnType.CreatedDate, True))
        _Columns.Add(New SelectableColumnVM(ExportColumn.ColumnType.LastModifiedDate, True))
        SelectedColumnsListBox.ItemsSource = _Columns

        Select Case Format
            Case Exporter.ExportFormat.CSV
                TitleLbl.Text = "Export Results To CSV File"
                ' The append option is made visible only for CSV; for other formats it keeps
                ' whatever visibility the markup gives it.
                AppendChk.Visibility = Windows.Visibility.Visible
            Case Exporter.ExportFormat.HTML
                TitleLbl.Text = "Export Results To HTML File"
            Case Exporter.ExportFormat.XLSX
                TitleLbl.Text = "Export Results To XLSX File"
        End Select

        ' Results must already be set, or this line throws. For example, 10 results with 3 checked
        ' show totals of 10 and 3.
        TotalResultsLbl.Text = Results.Count.ToString()
        Dim selectedResults As Integer = 0
        For Each resultVM In Results
            If resultVM.IsChecked Then
                selectedResults = selectedResults + 1
            End If
        Next

        SelectedResultsLbl.Text = selectedResults.ToString()
    End Sub

    Private Sub CloseBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CloseBtn.Click
        Me.Close()
    End Sub

    Private Sub OKBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OKBtn.Click
        Dim selectedColumns As New List(Of ExportColumn)
        For Each column In _Columns
            If column.IsChecked Then
                selectedColumns.Add(column.Data)
            End If
        Next

        ' An export needs at least one column, so the save dialog is never shown when every column
        ' is unchecked.
        If selectedColumns.Count = 0 Then
            MessageBox.Show("Please select at least one column to be exported", "No Columns Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Dim saveDlg As New Microsoft.Win32.SaveFileDialog()
        Select Case Format
            Case Exporter.ExportFormat.CSV
                saveDlg.Filter = "CSV Files (*.csv)|*.csv"
            Case Exporter.ExportFormat.HTML
                saveDlg.Filter = "HTML Files (*.html)|*.html"
            Case Exporter.ExportFormat.XLSX
                saveDlg.Filter = "Excel Files (*.xlsx)|*.xlsx"
        End Select


        ' ShowDialog returns a nullable Boolean; a cancelled dialog does not count as True, so
        ' nothing is exported.
        If saveDlg.ShowDialog() Then
            Dim filesToExport As New List(Of FileResult)
            ' A background thread does not keep the process alive if the application exits during
            ' an export. The thread starts only at the end of this block.
            Dim thread As New System.Threading.Thread(AddressOf DoExport)
            thread.IsBackground = True
            thread.Name = "EXPORT_THREAD"

            For Each fileResult In Results
                ' When the box is not checked, every result is exported. With it checked, 10
                ' results of which 3 are checked give 3 exported files.
                If (OnlySelectedChk.IsChecked AndAlso fileResult.IsChecked = False) Then
                    Continue For
                End If

                filesToExport.Add(fileResult.Data)
            Next

            TaskbarItemInfo.ProgressState = Windows.Shell.TaskbarItemProgressState.Indeterminate
            ProgressPanel.Visibility = Windows.Visibility.Visible
            OKBtn.IsEnabled = False
            SelectedColumnsListBox.IsEnabled = False
            ' Inputs stay disabled while the thread runs, so a second export cannot be started at
            ' the same time.
            CloseBtn.IsEnabled = False
            AppendChk.IsEnabled = False
            OnlySelectedChk.IsEnabled = False

            ' Thread.Start accepts a single object, so the file name, columns, files and append
            ' flag are packed into one tuple. DoExport unpacks it in this same order.
            thread.Start(New Tuple(Of String, List(Of ExportColumn), List(Of FileResult), Boolean)(saveDlg.FileName, selectedColumns, filesToExport, CBool(AppendChk.IsChecked)))
        End If
    End Sub

    Private Sub DoExport(Args As Object)
        Dim ErrorMessage As String = String.Empty

        Try
            ' This tuple type and item order must match the one built in OKBtn_Click, or the cast
            ' fails and the error is reported.
            Dim InputTuple = CType(Args, Tuple(Of String, List(Of ExportColumn), List(Of FileResult), Boolean))
            Exporter.ExportResults(InputTuple.Item1, InputTuple.Item2, InputTuple.Item3, Format, InputTuple.Item4, Directories)
        Catch ex As Exception
            ' Only the message is kept, and an empty string means success. The Finally block
            ' always calls ExportFinished through the Dispatcher, so the UI is updated on its own
            ' thread even after an error.
            ErrorMessage = ex.Message
        Finally
            'invoke on main thread
            Dispatcher.Invoke(New Action(Of String)(AddressOf ExportFinished), ErrorMessage)
        End Try
    End Sub

    Private Sub ExportFinished(ErrorMessage As String)
        ' The window can still be closed from its title bar during an export; in that case there
        ' is nothing left to update.
        If Not Me.IsLoaded Then
            Exit Sub
        End If

        TaskbarItemInfo.ProgressState = Windows.Shell.TaskbarItemProgressState.None
        ProgressPanel.Visibility = Windows.Visibility.Collapsed

        If String.IsNullOrEmpty(ErrorMessage) Then
            MessageBox.Show("Export completed successfully", "Operation Complete", MessageBoxButton.OK, MessageBoxImage.Information)
            Close()
        Else
            MessageBox.Show("Error encountered during export: " & ErrorMessage, "Error Encountered", MessageBoxButton.OK, MessageBoxImage.Error)
            ' After a failure the inputs are re-enabled so that the user can change the settings
            ' and try again.
            OKBtn.IsEnabled = True
            SelectedColumnsListBox.IsEnabled = True
            CloseBtn.IsEnabled = True
            AppendChk.IsEnabled = True
            OnlySelectedChk.IsEnabled = True
        End If
    End Sub

    Private Sub SelectedColumnsListBox_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Try
            If Not SelectedColumnsListBox.SelectedItem Is Nothing Then
                ' A double-click toggles the column's checkbox. A failed cast is caught and
                ' reported instead of crashing the window.
                CType(SelectedColumnsListBox.SelectedItem, SelectableColumnVM).IsChecked = Not CType(SelectedColumnsListBox.SelectedItem, SelectableColumnVM).IsChecked
            End If
        Catch ex As Exception
            MessageBox.Show("Error getting selected item: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ViewFilesLnk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Only results with IsChecked set are listed, whatever the state of OnlySelectedChk.
        Dim listOfFiles As New List(Of String)
        For Each fileResult In Results
            If fileResult.IsChecked Then
                listOfFiles.Add(fileResult.Data.Path)
            End If
        Next

        Dim viewFilesWindow As New ViewSelectedFilesWindow()
        viewFilesWindow.FileList = listOfFiles
        viewFilesWindow.ShowDialog()
    End Sub
End Class
