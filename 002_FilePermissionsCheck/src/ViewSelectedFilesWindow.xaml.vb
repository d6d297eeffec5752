Imports System.Windows

''' <summary>
''' Interaction logic for ViewSelectedFilesWindow.xaml
''' </summary>
Public Class ViewSelectedFilesWindow

    ' files to display
    Public Property FileList As List(Of String)

    ' close dialog
    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        DialogResult = False
    End Sub


    ' display files alphabetically
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' sort list by name and bind to listbox
        FileList.Sort()
        ' Sort reorders the caller's list in place. FileList must be set before the window loads.
        FilesListBox.ItemsSource = FileList

    End Sub
End Class
