Imports System.IO
Imports Xunit

' Log is shared by every reporter, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a new reporter whose constructor handlers record every announced directory and
''' every message with its error flag. Assertions can then check both the order and the content of
''' events.
''' </summary>
Public Class ReporterTests
    Implements IDisposable

    Private ReadOnly _Tree As New TempTree
    Private ReadOnly _Reporter As New FilePermissionReporter
    Private ReadOnly _Directories As New List(Of String)
    ''' <summary>
    ''' Each tuple holds the message text and whether it was an error. The time argument is not
    ''' kept.
    ''' </summary>
    Private ReadOnly _Messages As New List(Of Tuple(Of String, Boolean))

    Public Sub New()
        AddHandler _Reporter.DirectoryUpdate, Sub(d) _Directories.Add(d)
        AddHandler _Reporter.InformationalUpdate, Sub(t, m, e) _Messages.Add(Tuple.Create(m, e))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Tree.Dispose()
    End Sub

    <Fact>
    Public Sub ScanVisitsEveryFolderAndFileThenFinishes()
        ' The tree built here is root holding a.txt, and root\child holding b.txt.
        Dim Root = _Tree.Folder("root", "a.txt")
        Dim Child = _Tree.Folder(Path.Combine("root", "child"), "b.txt")
        _Reporter.Settings.RaiseInformationalEvents = True
        _Reporter.Settings.GetOwners = True
        Dim RunningDuringScan As Boolean
        ' This second handler captures Running while the scan is in progress. Together with the
        ' check after StartReport returns, it shows the flag is set during the scan and cleared
        ' when the scan ends.
        AddHandler _Reporter.DirectoryUpdate, Sub(d) RunningDuringScan = _Reporter.Running

        _Reporter.StartReport(New List(Of String) From {Root})

        ' A parent is announced before its subfolders, so the order is root and then child.
        Assert.Equal({Root, Child}, _Directories)
        Assert.Contains(_Messages, Function(m) m.Item1 = "Inspecting file " & Path.Combine(Root, "a.txt"))
        Assert.Contains(_Messages, Function(m) m.Item1 = "Inspecting file " & Path.Combine(Child, "b.txt"))
        ' The last message is "Report finished", raised with the error flag False.
        Assert.Equal(Tuple.Create("Report finished", False), _Messages.Last)
        Assert.True(RunningDuringScan)
        Assert.False(_Reporter.Running)
    End Sub

    <Fact>
    Public Sub MissingFolderIsReportedAsAnErrorAndTheNextPathIsStillScanned()
        Dim Missing = Path.Combine(_Tree.Root, "missing")
        Dim Existing = _Tree.Folder("existing")

        _Reporter.StartReport(New List(Of String) From {Missing, Existing})

        ' The missing folder is still announced through DirectoryUpdate before its failure is
        ' reported. The scan then goes on to the existing folder.
        Assert.Equal({Missing, Existing}, _Directories)
        ' Without informational events only errors are raised, so the closing message is not.
        Dim Only = Assert.Single(_Messages)
        ' The error text is built as "Error encountered on directory ", then the path, then " :
        ' Directory does not exist".
        Assert.Equal("Error encountered on directory " & Missing & " : Directory does not exist", Only.Item1)
        Assert.True(Only.Item2)
    End Sub

    <Fact>
    Public Sub SubLevelCountSkipsDeeperFoldersUntilReset()
        Dim Root = _Tree.Folder("root")
        Dim Level2 = _Tree.Folder(Path.Combine("root", "l2"))
        Dim Level3 = _Tree.Folder(Path.Combine("root", "l2", "l3"))
        Dim Level4 = _Tree.Folder(Path.Combine("root", "l2", "l3", "l4"))
        ' With a limit of 2, root and l2 are scanned, l3 is announced but skipped with a non-error
        ' message, and l4 is never reached.
        _Reporter.Settings.SubLevelCount = 2
        _Reporter.Settings.RaiseInformationalEvents = True

        _Reporter.StartReport(New List(Of String) From {Root})

        ' The skipped folder is announced before the depth check, its subfolders are not.
        Assert.Equal({Root, Level2, Level3}, _Directories)
        Assert.Contains(Tuple.Create("Skipping directory (and all sub directories) as the sub directory level limit of 2 has been reached: " & Level3, False), _Messages)

        ' After Reset the same reporter visits all four levels, so the limit no longer applies.
        _Reporter.Reset()
        _Directories.Clear()
        _Reporter.StartReport(New List(Of String) From {Root})
        Assert.Equal({Root, Level2, Level3, Level4}, _Directories)
    End Sub

    <Fact>
    Public Sub CancelStopsTheReportAndTheNextReportStartsAgain()
        Dim First = _Tree.Folder("first", "a.txt")
        _Tree.Folder(Path.Combine("first", "sub"))
        Dim Second = _Tree.Folder("second")
        _Reporter.Settings.RaiseInformationalEvents = True
        ' Handlers run in the order they were added, so the constructor's handler has already
        ' recorded First when this one checks the count is 1. It cancels only on the first
        ' announcement, during the first DirectoryUpdate.
        AddHandler _Reporter.DirectoryUpdate, Sub(d) If d = First AndAlso _Directories.Count = 1 Then _Reporter.Cancel()

        _Reporter.StartReport(New List(Of String) From {First, Second})

        ' Cancelling in the first announcement stops the scan before any file in First is
        ' inspected, before its "sub" folder, and before Second.
        Assert.Equal({First}, _Directories)
        Assert.DoesNotContain(_Messages, Function(m) m.Item1.StartsWith("Inspecting file"))
        ' A cancelled report ends with "User cancelled report" instead of "Report finished".
        Assert.Equal("User cancelled report", _Messages.Last.Item1)

        _Directories.Clear()
        ' The cancelling handler is still attached, but it does not fire for Second. The second
        ' run then finishes normally, which shows a cancel does not carry over into the next
        ' StartReport.
        _Reporter.StartReport(New List(Of String) From {Second})
        Assert.Equal({Second}, _Directories)
        Assert.Equal("Report finished", _Messages.Last.Item1)
    End Sub

    <Fact>
    Public Sub FriendlyDescriptionForEachReason()
        Assert.Equal("File does not inherit permissions", FilePermissionReporter.GetFriendlyDescriptionForResultReason(FilePermissionReporter.ResultReasonType.DoesNotInherit))
        Assert.Equal("File has different permissions to parent directory (has permissions that are not present on parent directory)",
                     FilePermissionReporter.GetFriendlyDescriptionForResultReason(FilePermissionReporter.ResultReasonType.HasMorePermissionsThanParent))
        Assert.Equal("File has different permissions to parent directory (does not have all permissions that are present on parent directory)",
                     FilePermissionReporter.GetFriendlyDescriptionForResultReason(FilePermissionReporter.ResultReasonType.HasLessPermissionsThanParent))
        ' Nothing is the enum's zero value, and its description is "Unknown".
        Assert.Equal("Unknown", FilePermissionReporter.GetFriendlyDescriptionForResultReason(Nothing))
    End Sub

    <Fact>
    Public Sub GenericRightsMapToTheirSpecificRights()
        ' Each generic bit is cast into FileSystemRights, as it would appear in an access rule,
        ' and the mapped result is cast back to Integer for comparison.
        Dim Map = Function(r As FilePermissionReporter.GenericRights) CInt(FilePermissionReporter.MapGenericRightsToFileSystemRights(CType(r, Security.AccessControl.FileSystemRights)))
        Assert.Equal(FilePermissionReporter.MappedGenericRights.FILE_GENERIC_EXECUTE, Map(FilePermissionReporter.GenericRights.GENERIC_EXECUTE))
        Assert.Equal(FilePermissionReporter.MappedGenericRights.FILE_GENERIC_READ, Map(FilePermissionReporter.GenericRights.GENERIC_READ))
        Assert.Equal(FilePermissionReporter.MappedGenericRights.FILE_GENERIC_WRITE, Map(FilePermissionReporter.GenericRights.GENERIC_WRITE))
        Assert.Equal(FilePermissionReporter.MappedGenericRights.FILE_GENERIC_ALL, Map(FilePermissionReporter.GenericRights.GENERIC_ALL))
        ' Two generic bits set together must map to the bitwise OR of two specific masks, not just
        ' one of them.
        Assert.Equal(&H120089 Or &H120116, Map(FilePermissionReporter.GenericRights.GENERIC_READ Or FilePermissionReporter.GenericRights.GENERIC_WRITE))
        ' Specific rights are not generic bits, so they map to nothing.
        Assert.Equal(0, CInt(FilePermissionReporter.MapGenericRightsToFileSystemRights(Security.AccessControl.FileSystemRights.FullControl)))
    End Sub

    <Fact>
    Public Sub NoPropagateFolderRuleStillAppliesToFiles()
        ' The scan cannot read ACLs under Mono, so the folder list is built directly.
        Dim Rules As New Security.AccessControl.AuthorizationRuleCollection
        ' The rule is built from a SID string, so no account lookup is involved. It combines
        ' ObjectInherit with NoPropagateInherit.
        Rules.AddRule(New Security.AccessControl.FileSystemAccessRule(New Security.Principal.SecurityIdentifier("S-1-5-32-545"),
            Security.AccessControl.FileSystemRights.Modify, Security.AccessControl.InheritanceFlags.ObjectInherit,
            Security.AccessControl.PropagationFlags.NoPropagateInherit, Security.AccessControl.AccessControlType.Allow))
        ' GetUniquePermissions is private and is reached only through reflection. Renaming it or
        ' changing its parameters makes GetMethod return Nothing, so the Invoke call then fails.
        Dim GetUnique = GetType(FilePermissionReporter).GetMethod("GetUniquePermissions", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

        Dim Entries = CType(GetUnique.Invoke(_Reporter, {Rules, True}), List(Of PermissionEntry))

        ' Exactly one entry must come back, and its AppliesTo must be ThisFolderAndFiles, even
        ' though NoPropagateInherit is set.
        Assert.Equal(PermissionEntry.ApplyToOption.ThisFolderAndFiles, Assert.Single(Entries).AppliesTo)
    End Sub

End Class
