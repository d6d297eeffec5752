Imports System.IO
Imports Xunit

''' <summary>
''' Log is shared state. Dispose turns debugging off and clears LogPath so that a later test does
''' not inherit this test's settings.
''' </summary>
Public Class LogTests
    Implements IDisposable

    Private ReadOnly _Tree As New TempTree

    Public Sub Dispose() Implements IDisposable.Dispose
        Log.DebugEnabled = False
        Log.LogPath = String.Empty
        _Tree.Dispose()
    End Sub

    <Fact>
    Public Sub EntryIsAppendedAndItsFolderCreated()
        Dim LogFile = Path.Combine(_Tree.Root, "new", "debug.txt")
        Log.LogPath = LogFile
        Log.DebugEnabled = True

        ' The surrounding spaces let the assertions check that the entry is trimmed, as "first"
        ' must follow the tab directly.
        Log.WriteDebugEntry("  first  ")
        Log.WriteDebugEntry("second")

        Dim Lines = File.ReadAllLines(LogFile)
        Assert.Equal(2, Lines.Length)
        ' EndsWith is used because only the text after the tab is fixed. Two lines for two calls
        ' show that the second entry is appended, not written over the first.
        Assert.EndsWith(vbTab & "first", Lines(0))
        Assert.EndsWith(vbTab & "second", Lines(1))
    End Sub

    <Fact>
    Public Sub NothingIsWrittenWhenDisabledOrWithoutLogPath()
        Dim LogFile = Path.Combine(_Tree.Root, "debug.txt")
        Log.LogPath = LogFile
        Log.DebugEnabled = False
        Log.WriteDebugEntry("disabled")
        Assert.False(File.Exists(LogFile))

        Log.LogPath = String.Empty
        Log.DebugEnabled = True
        Log.WriteDebugEntry("no path")
        ' An empty root proves that nothing was written anywhere, neither a file nor a folder.
        Assert.Empty(Directory.GetFileSystemEntries(_Tree.Root))
    End Sub

    <Fact>
    Public Sub FolderThatCannotBeCreatedThrowsApplicationException()
        ' A plain file named "file" stands where the log's parent folder would be, so creating
        ' "file\sub" must fail.
        Dim Blocker = Path.Combine(_Tree.Root, "file")
        File.WriteAllText(Blocker, "x")
        Log.LogPath = Path.Combine(Blocker, "sub", "debug.txt")
        Log.DebugEnabled = True

        Dim ex = Assert.Throws(Of ApplicationException)(Sub() Log.WriteDebugEntry("x"))
        ' The message names the folder that could not be created, not the log file itself.
        Assert.StartsWith("Error writing to debug log file, target directory (" & Path.Combine(Blocker, "sub") & ")", ex.Message)
    End Sub

    <Fact>
    Public Sub PlainFileNameIsWrittenToTheCurrentFolder()
        Dim Previous = Directory.GetCurrentDirectory
        ' The current directory is process-wide, so Finally restores it even if the write throws.
        ' The plain name "debug.txt" resolves against the current directory.
        Directory.SetCurrentDirectory(_Tree.Root)
        Try
            Log.LogPath = "debug.txt"
            Log.DebugEnabled = True
            Log.WriteDebugEntry("here")
        Finally
            Directory.SetCurrentDirectory(Previous)
        End Try

        ' TrimEnd strips the line ending so that EndsWith can match the entry text.
        Assert.EndsWith(vbTab & "here", File.ReadAllText(Path.Combine(_Tree.Root, "debug.txt")).TrimEnd)
    End Sub

End Class
