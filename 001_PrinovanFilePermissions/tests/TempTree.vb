Imports System.IO

''' <summary>
''' A folder under the temporary folder for one test, removed when the test ends.
''' </summary>
Public Class TempTree
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "fpc-tests-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Root)
    End Sub

    ''' <summary>
    ''' Creates the folder (and any file named) under Root and returns its full path.
    ''' </summary>
    Public Function Folder(RelativePath As String, ParamArray FileNames As String()) As String
        Dim FullPath As String = Path.Combine(Root, RelativePath)
        Directory.CreateDirectory(FullPath)
        For Each Name In FileNames
            File.WriteAllText(Path.Combine(FullPath, Name), "x")
        Next
        Return FullPath
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

End Class
