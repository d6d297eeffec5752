' Last-resort handler for exceptions that escape the WPF dispatcher: it shows the full exception
' text to the user, then writes it to the debug log.
Imports System.Windows
Imports Prinovan.FilePermissions

Class Application

    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        MessageBox.Show("Unexpected fatal error: " + e.Exception.ToString, "Unexpected Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Log.WriteDebugEntry("Unhandled exception: " + e.Exception.ToString)
    End Sub

End Class
