' Dialog that shows the running assembly's version and a build date, opens the vendor web page in
' the default browser, and closes on Cancel.
Imports System.Windows

Public Class AboutWindow
    Inherits Window

#Region "Event Handlers"

    Private Sub WebsiteLnk_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Any launch failure is caught and answered with a warning asking the user to browse
            ' there by hand.
            Process.Start("http://www.softwarevendor.example/Software.html")
        Catch ex As Exception
            Windows.MessageBox.Show("Error launching web browser, please manually navigate to www.softwarevendor.example", "Error Launching Browser", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub


    Private Sub CancelBtn_Click(sender As Object, e As RoutedEventArgs) Handles CancelBtn.Click
        Me.Close()
    End Sub
#End Region

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        VersionLbl.Text = My.Application.Info.Version.ToString
        BuildDateLbl.Text = "1st February 2015"
    End Sub
End Class
