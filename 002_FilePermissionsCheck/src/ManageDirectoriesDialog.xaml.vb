Imports System.Collections.ObjectModel
Imports System.Windows

''' <summary>
''' Interaction logic for ManageDirectoriesDialog.xaml
''' </summary>
Public Class ManageDirectoriesDialog

    ' paths to scan on return
    Public Property SelectedPaths As New List(Of String)

    ' options returned - whether to exclude system files
    Public Property ExcludeSystem As Boolean

    ' how many directory levels to scan down into from base
    ' 0 = no limit
    Public Property LimitLevels As Integer = 0

    ' collection underlying listbox that lists paths
    Private _Paths As New ObservableCollection(Of String)


    ' close dialog and return false if opted to close
    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        DialogResult = False
    End Sub


    ' set controls to pass in selected options when opened
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Edits go to this collection rather than SelectedPaths, so a cancelled dialog leaves the
        ' caller's list untouched, and the listbox updates itself on each add or remove.
        PathsListbox.ItemsSource = _Paths

        ' add each path passed in to binding list for listing
        For Each item As String In SelectedPaths
            _Paths.Add(item)
        Next

        ' if level limit provided, enable checkbox and fill numerical
        If LimitLevels > 0 Then
            ' A limit of 0 or below leaves the checkbox unchecked and the box empty, which means
            ' no limit.
            LimitLevelsChk.IsChecked = True
            LevelsBox.Text = LimitLevels.ToString()
        End If

        ' set system box to current selection
        ExcludeSystemChk.IsChecked = ExcludeSystem

    End Sub


    ' store options in full properties before closing to return selection
    Private Sub OKBtn_Click(sender As Object, e As RoutedEventArgs) Handles OKBtn.Click

        Try

            ' if levels limited, ensure filled with positive number
            If LimitLevelsChk.IsChecked = True Then
            ' OrElse stops at the first failed test, so CInt only sees text that passed IsNumeric.
            ' CInt rounds halves to even, e.g. "2.5" gives 2 and "3.5" gives 4; a number beyond
            ' Integer range throws and is reported by the handler below.
            If String.IsNullOrEmpty(LevelsBox.Text) OrElse Not IsNumeric(LevelsBox.Text) OrElse CInt(LevelsBox.Text) < 1 Then
                    MessageBox.Show("Please enter a valid number of levels of sub directories to scan (must be above 0)", "Invalid Options Selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    ' Leaving without setting DialogResult keeps the dialog open so the entry can
                    ' be corrected.
                    Exit Sub
                End If

            End If


            ' read back selected options and paths
            ExcludeSystem = ExcludeSystemChk.IsChecked
            If LimitLevelsChk.IsChecked = True Then
                LimitLevels = CInt(LevelsBox.Text)
            Else
                ' When unchecked, any text in the box is ignored and 0 (no limit) is returned.
                LimitLevels = 0
            End If

            ' take copy of current list of paths
            Dim newpaths As New List(Of String)
            ' The caller receives a plain list that is not tied to the listbox.
            newpaths.AddRange(_Paths)

            ' pass back selected paths
            SelectedPaths = newpaths

            ' This closes the dialog, so it must come after every returned property is set.
            DialogResult = True

        Catch ex As Exception

            MessageBox.Show("Error getting selected options: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
       
    End Sub


    ' add a directory path with the Add Directory dialog
    Private Sub AddBtn_Click(sender As Object, e As RoutedEventArgs) Handles AddBtn.Click

       Dim selector As New AddDirectoryDialog

        ' if path selected, check if already exists within listbox then add if not
        If selector.ShowDialog AndAlso Not _Paths.Contains(selector.SelectedPath) Then
            ' Matching is by exact string, so only identical paths are kept out.
            _Paths.Add(selector.SelectedPath)
        End If

    End Sub


    ' remove selected path from list
    Private Sub RemoveBtn_Click(sender As Object, e As RoutedEventArgs) Handles RemoveBtn.Click

        Try

            ' only remove selected items from listbox and collection in case of error

            If PathsListbox.SelectedItem IsNot Nothing Then
                ' Adds skip duplicates, so removing the first match removes the only copy.
                _Paths.Remove(PathsListbox.SelectedItem)
            End If


        Catch ex As Exception

            MessageBox.Show("Error removing selected item: " & ex.Message, "Error Removing Item", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
       
    End Sub


    ' get confirmation and then remove all items from listbox / binding collection
    Private Sub RemoveAllBtn_Click(sender As Object, e As RoutedEventArgs) Handles RemoveAllBtn.Click

        ' Only Yes clears the list; No and Cancel leave it unchanged.
        If MessageBox.Show("Are you sure you want to remove all directory paths?", "Confirm Removal", MessageBoxButton.YesNoCancel, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            _Paths.Clear()
        End If

       
    End Sub


    Private Sub ExportBtn_Click(sender As Object, e As RoutedEventArgs) Handles ExportBtn.Click

        Try

            Dim paths As New Text.StringBuilder
            For Each item As String In _Paths
                paths.AppendLine(item)
            Next

            Dim save As New Microsoft.Win32.SaveFileDialog
            save.Filter = "Text Files (*.txt)|*.txt"

            If save.ShowDialog = True Then

                ' False overwrites any existing file instead of appending; an empty list writes an
                ' empty file.
                My.Computer.FileSystem.WriteAllText(save.FileName, paths.ToString, False)

                MessageBox.Show("Directory list exported to file successfully", "Export Complete", MessageBoxButton.OK, MessageBoxImage.Information)
            End If

        Catch ex As Exception

            MessageBox.Show("Error exporting directory list: " & ex.Message, "Error Exporting", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub


    ' import a list of directories from an existing file and add to existing
    Private Sub ImportBtn_Click(sender As Object, e As RoutedEventArgs) Handles ImportBtn.Click

        Try


            Dim load As New Microsoft.Win32.OpenFileDialog
            load.Filter = "Text Files (*.txt)|*.txt"
            If load.ShowDialog = True Then
                Dim txt As String = My.Computer.FileSystem.ReadAllText(load.FileName)
                ' This reads the one path per line that export writes, dropping blank lines; lines
                ' are not trimmed.
                Dim lines() As String = txt.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)

                For Each i As String In lines
                    If Not _Paths.Contains(i) Then
                        _Paths.Add(i)
                    End If
                Next

                ' Shown even when every path was already listed.
                MessageBox.Show("Directories from file imported successfully", "Import Complete", MessageBoxButton.OK, MessageBoxImage.Information)
            End If

        Catch ex As Exception

            MessageBox.Show("Error importing directory list from file: " & ex.Message & vbNewLine & vbNewLine & "Please ensure the file has each directory path on its own line and is not enclosed in speech marks", "Error Parsing File", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

End Class
