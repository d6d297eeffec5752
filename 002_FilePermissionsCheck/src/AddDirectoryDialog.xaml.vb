' The dialog collects one directory path. A caller may preset SelectedPath, and Window_Loaded
' shows it in the text box; the user can then type a path or browse for one. OK checks that the
' text is not blank and that the directory exists, or lets the user confirm a path that could not
' be found. Only after these checks is the text copied back to SelectedPath and DialogResult set
' to True, which closes the window. Cancel sets DialogResult to False, so callers should read
' SelectedPath only after a True result.
Imports System.Windows
Imports Prinovan.FilePermissions

''' <summary>
''' A dialog used for specifying a new directory that the user wishes to run the file permissions check on
''' </summary>
Public Class AddDirectoryDialog
    Private _SelectedPath As String

    Public Property SelectedPath As String
        Get
            Return _SelectedPath
        End Get
        Set(value As String)
            _SelectedPath = value
        End Set
    End Property

    Private Sub CancelBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles CancelBtn.Click
        Me.DialogResult = False
    End Sub

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' A preset that is empty or only whitespace is ignored, so the box keeps its starting
        ' text.
        If Not String.IsNullOrWhiteSpace(SelectedPath) Then
            DirectoryPathBox.Text = SelectedPath
        End If
        DirectoryPathBox.Focus()
    End Sub

    Private Sub BrowseBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BrowseBtn.Click
        Using dlg As New System.Windows.Forms.FolderBrowserDialog
            dlg.Description = "Select the directory that you want to report on files in"
            ' The user can only pick a folder that already exists, because the dialog offers no
            ' button for creating one.
            dlg.ShowNewFolderButton = False
            If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                DirectoryPathBox.Text = dlg.SelectedPath
            End If
        End Using
    End Sub

    Private Sub OKBtn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OKBtn.Click
        If String.IsNullOrWhiteSpace(DirectoryPathBox.Text) Then
            MessageBox.Show("Please specify a directory that you want to scan for files in", "No Directory Specified", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Try
            If Not System.IO.Directory.Exists(DirectoryPathBox.Text) Then
                ' Answering No, or closing the prompt, leaves this dialog open for another
                ' attempt. Yes accepts a path that could not be confirmed.
                If MessageBox.Show("Could not confirm that the specified directory exists. Do you want to add it anyway?", "Directory Does Not Exist", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Exclamation) <> System.Windows.MessageBoxResult.Yes Then
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error checking to see if folder exists: " & ex.Message, "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            Exit Sub
        End Try

        ' SelectedPath is written only on this success path, so Cancel leaves the caller's preset
        ' value unchanged.
        Me.SelectedPath = DirectoryPathBox.Text
        Me.DialogResult = True
    End Sub
End Class
