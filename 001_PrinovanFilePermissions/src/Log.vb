' Appends timestamped debug lines to one shared log file for the whole process. WriteDebugEntry
' does nothing unless DebugEnabled is set and LogPath is non-empty. Otherwise it creates the
' target folder if needed and appends under a lock, so concurrent callers never interleave their
' writes.
Imports System.IO
Public Class Log

    Shared _Lock As New Object
    Public Shared Property LogPath As String = String.Empty
    Public Shared Property DebugEnabled As Boolean

    <Diagnostics.DebuggerStepThrough()> _
    Public Shared Sub WriteDebugEntry(ByVal Message As String)
        ' Read once, so the check that follows uses a single value.
        Dim DebugLogEnabled As Boolean = _DebugEnabled

        If DebugLogEnabled Then
            If String.IsNullOrEmpty(_LogPath) Then
                Return
            End If
            SyncLock (_Lock)
                Dim TargetDir As String = System.IO.Path.GetDirectoryName(_LogPath)
                ' A plain file name has no folder part and is written to the current folder.
                If Not String.IsNullOrEmpty(TargetDir) AndAlso Not Directory.Exists(TargetDir) Then
                    Try
                        Directory.CreateDirectory(TargetDir)
                    Catch ex As Exception
                        Throw New ApplicationException("Error writing to debug log file, target directory (" & TargetDir & ") could not be created due to the following error: " & ex.Message)
                    End Try
                End If

                Try

                    ' Each line holds the time, a tab, the thread name (blank for an unnamed
                    ' thread), a tab and the trimmed message; the True argument appends, creating
                    ' the file when it is missing.
                    My.Computer.FileSystem.WriteAllText(_LogPath, Now.ToString & " " & vbTab & Threading.Thread.CurrentThread.Name & " " & vbTab & Message.Trim & vbNewLine, True)
                Catch ex As Exception
                    ' Write failures reach the caller as ApplicationException, so a broken log
                    ' path can stop the operation that logged.
                    Throw New ApplicationException("Error writing to debug log file (" & _LogPath & ") : " & ex.Message)
                End Try
            End SyncLock
        End If
    End Sub
End Class
