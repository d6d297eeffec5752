' Walks one or more directory trees and reports two kinds of file: files that block inheritance,
' and files whose access rules differ from those of their containing folder. Each such file raises
' ResultFound. StartReport clears the owner cache and calls RecursiveCheckPermissions once per
' root. That method scans the folder's files, then recurses into subfolders, honouring the level
' limit, the system and reparse-point skips and the cancel flag. For a comparison, both the
' folder's and the file's rules are reduced by GetUniquePermissions to merged PermissionEntry
' lists with generic rights expanded, and CheckForMatchingPermissions then tests containment in
' each direction. Progress and errors go through UpdateProgress to the debug log, and to
' InformationalUpdate when enabled or on error.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Prinovan.WindowsApi

Public Class FilePermissionReporter

    ''' <summary>
    ''' Raised once per reported file, on the thread running StartReport; the scan waits for every
    ''' handler to return before it moves on.
    ''' </summary>
    Public Event ResultFound(ByVal Result As FileResult)
    ''' <summary>
    ''' Raised for every error, but for other progress messages only when
    ''' Settings.RaiseInformationalEvents is set; Details arrives trimmed.
    ''' </summary>
    Public Event InformationalUpdate(ByVal TimeRaised As DateTime, ByVal Details As String, ByVal IsError As Boolean)
    ''' <summary>
    ''' Raised on entry to each folder after the cancel check but before the level, system and
    ''' reparse checks, so folders that are then skipped are announced too.
    ''' </summary>
    Public Event DirectoryUpdate(ByVal CurrentDirectory As String)
    ''' <summary>
    ''' Stored in FileResult.ResultReason; the values start at 1, so an unset reason of 0 differs
    ''' from all three and is described as "Unknown".
    ''' </summary>
    Public Enum ResultReasonType
        DoesNotInherit = 1
        HasMorePermissionsThanParent = 2
        HasLessPermissionsThanParent = 3
    End Enum
    Public Enum MappedGenericRights
        ''' <summary>
        ''' Equivalent to FileSystemRights.ExecuteFile, FileSystemRights.ReadAttributes, FileSystemRights.ReadPermissions, and FileSystemRights.Synchronize.
        ''' </summary>
        FILE_GENERIC_EXECUTE = &H1200A0
        ''' <summary>
        ''' Equivalent of FileSystemRights.ReadData, FileSystemRights.ReadExtendedAttributes, FileSystemRights.ReadAttributes, FileSystemRights.ReadPermissions, and FileSystemRights.Synchronize.
        ''' </summary>
        FILE_GENERIC_READ = &H120089
        ''' <summary>
        ''' Equivalent of FileSystemRights.AppendData, 
        ''' FileSystemRights.WriteData, 
        ''' FileSystemRights.WriteAttributes, 
        ''' FileSystemRights.WriteExtendedAttributes, 
        ''' FileSystemRights.ReadPermissions, and 
        ''' FileSystemRights.Synchronize.
        ''' </summary>
        FILE_GENERIC_WRITE = &H120116
        ''' <summary>
        ''' Equivalent to FileSystemRights.FullControl.
        ''' </summary>
        FILE_GENERIC_ALL = &H1F01FF
    End Enum
    ''' <summary>
    ''' Bits 31 to 28 of an access mask, which MapGenericRightsToFileSystemRights tests for and
    ''' expands into specific file rights.
    ''' </summary>
    <Flags()> _
    Public Enum GenericRights
        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
        GENERIC_EXECUTE = &H20000000
        GENERIC_ALL = &H10000000
    End Enum
        
    ''' <summary>
    ''' Returns a friendly name for each result reason.
    ''' </summary>
    ''' <param name="ReasonType">The ResultReasonType for which to return the friendly name.</param>
    Public Shared Function GetFriendlyDescriptionForResultReason(ByVal ReasonType As ResultReasonType) As String
        Select Case ReasonType
            Case ResultReasonType.DoesNotInherit
                Return "File does not inherit permissions"
            Case ResultReasonType.HasLessPermissionsThanParent
                Return "File has different permissions to parent directory (does not have all permissions that are present on parent directory)"
            Case ResultReasonType.HasMorePermissionsThanParent
                Return "File has different permissions to parent directory (has permissions that are not present on parent directory)"
            Case Else
                Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Maps a SID string to the owner text shown for it, or to the SID itself once translation has
    ''' failed, so each SID is translated at most once per report; emptied by Reset and at each
    ''' StartReport.
    ''' </summary>
    Private _OwnerCache As New Dictionary(Of String, String)

    ''' <summary>
    ''' Resets properties/options to their defaults.
    ''' </summary>
    Public Sub Reset()
        ' Restores only the settings, the cancel flag and the cache; Running is left as it is.
        Settings.RaiseInformationalEvents = False
        Settings.SubLevelCount = 0
        Settings.IgnoreSystem = False
        Cancelled = False
        Settings.OnlyFindDifferentPermissions = False
        Settings.OnlyFindNonInheriting = False
        Settings.GetOwners = False
        Settings.ThrottleCpu = False
        _OwnerCache.Clear()
    End Sub

    ''' <summary>
    ''' Initiates report.
    ''' </summary>
    Public Sub StartReport(ByVal TargetDirectoryPaths As List(Of String))
        ' Runs on the caller's thread until all roots are done or Cancel is seen; because
        ' Cancelled is reset here, a Cancel made before this call has no effect.
        Me.Cancelled = False
        Me.Running = True
        Try

            ' An empty cache at the start means every owner SID is translated afresh in this run.
            _OwnerCache.Clear()

            For Each Path As String In TargetDirectoryPaths

                ' Each root enters at level 0, which the callee raises to 1 before testing the
                ' level limit.
                RecursiveCheckPermissions(Path, 0)

                If _Cancelled Then
                    Exit For
                End If

            Next

            If Cancelled Then
                UpdateProgress("User cancelled report", False)
            Else
                UpdateProgress("Report finished", False)
            End If

        Catch ex As Exception
            ' Only exceptions that escape RecursiveCheckPermissions's own handlers arrive here;
            ' they are reported and rethrown, and Finally still clears Running.
            UpdateProgress("Error during report: " & ex.Message, True)
            Throw
        Finally
            Me.Running = False
        End Try
    End Sub

    ''' <summary>
    ''' Options are read live during the scan, so changing them while a report runs affects the
    ''' folders and files not yet visited.
    ''' </summary>
    Public Property Settings As New ReportConfiguration

    ''' <summary>
    ''' True from the start of StartReport until its Finally runs, including while an error is being
    ''' reported.
    ''' </summary>
    Public Property Running As Boolean
    Public Property Cancelled As Boolean

    Private Sub RecursiveCheckPermissions(ByVal RootPath As String, ByVal CurrentLevel As Integer)

        ' Filled lazily by the first file that needs a comparison, so a folder whose files all
        ' skip the comparison never has its own ACL read.
        Dim ParentDirPermissions As List(Of PermissionEntry)

        Try

            If Cancelled Then
                Return
            End If

            RaiseEvent DirectoryUpdate(RootPath)

            ' Example: with SubLevelCount 2, a root is level 1 and its subfolders level 2, and
            ' both are scanned; grandchildren reach 3 and are skipped with their whole subtree.
            ' SubLevelCount 0 means no limit.
            CurrentLevel += 1

            If Settings.SubLevelCount <> 0 AndAlso CurrentLevel > Settings.SubLevelCount Then
                UpdateProgress("Skipping directory (and all sub directories) as the sub directory level limit of " & Settings.SubLevelCount & " has been reached: " & RootPath, False)
                Return
            End If

            Dim CurrentDir As New DirectoryInfo(RootPath)

            ' A missing folder throws here and is caught by this method's own handler, which
            ' reports it; sibling folders and other roots still run.
            If Not CurrentDir.Exists Then
                Throw New ApplicationException("Directory does not exist")
            End If

            If Settings.IgnoreSystem AndAlso (CurrentDir.Attributes And FileAttributes.System) = FileAttributes.System Then
                UpdateProgress("Skipping directory (and all sub directories) as it is a system directory: " & RootPath, False)
                Return
            End If
            ' Reparse points are never entered, whatever the settings, so folders reached through
            ' links or junctions are left out of the walk.
            If (CurrentDir.Attributes And FileAttributes.ReparsePoint) = FileAttributes.ReparsePoint Then
                UpdateProgress("Skipping directory (and all sub directories) as it is a reparse point: " & RootPath, False)
                Return
            End If
            ParentDirPermissions = Nothing

            ' An error listing this folder's files goes to the outer handler and abandons this
            ' folder and its subtree; errors on single files are caught inside the loop, so the
            ' remaining files are still checked.
            For Each FilePath In Directory.GetFiles(RootPath)
                Try
                    If Cancelled Then
                        Exit For
                    End If

                    UpdateProgress("Inspecting file " & FilePath, False)

                    Dim FileInfo As New FileInfo(FilePath)

                    If Settings.IgnoreSystem AndAlso (FileInfo.Attributes And FileAttributes.System) = FileAttributes.System Then
                        UpdateProgress("Skipping file as it is a system file: " & FilePath, False)
                        Continue For
                    End If

                    ' Only the access rules and the owner are read; the owner SID is needed both
                    ' for S-1-3-0 substitution and for GetOwners.
                    Dim FileSecurity As FileSecurity = FileInfo.GetAccessControl(AccessControlSections.Access Or AccessControlSections.Owner)
                    ' A file counts as inheriting unless its access rules are protected; an
                    ' inheriting file may still carry explicit rules alongside the inherited ones.
                    Dim FileInheritsPermissions As Boolean = Not FileSecurity.AreAccessRulesProtected
                    Dim StandardParentDirPermissionsMatch As Boolean = False

                    UpdateProgress("File inherits permissions = " & FileInheritsPermissions & " | " & FilePath, False)

                    ' A protected file is reported as DoesNotInherit unless
                    ' OnlyFindDifferentPermissions is set, in which case it falls through to the
                    ' comparison. An inheriting file is compared unless OnlyFindNonInheriting is
                    ' set. With both settings on, every file reaches the last branch.
                    If Not FileInheritsPermissions AndAlso Not Settings.OnlyFindDifferentPermissions Then
                        UpdateProgress("File does not inherit permissions so getting file details and adding to results | " & FilePath, False)
                        Dim Result As New FileResult With {.Path = FilePath,
                                                           .InheritsPermissions = False}
                        PopulateFileDetails(Result, FileInfo, FileSecurity)
                        Result.ResultReason = ResultReasonType.DoesNotInherit
                        RaiseEvent ResultFound(Result)
                        Continue For
                    ElseIf Not Settings.OnlyFindNonInheriting Then
                        If ParentDirPermissions Is Nothing Then
                            Try
                                ' Parent entries that do not reach files are dropped here, unlike
                                ' in the file's own list. A failure is wrapped and caught by the
                                ' per-file handler, so ParentDirPermissions stays Nothing and the
                                ' next file tries the read again.
                                ParentDirPermissions = GetUniquePermissions(CurrentDir.GetAccessControl.GetAccessRules(True, True, GetType(SecurityIdentifier)), True)
                            Catch ex As Exception
                                Throw New ApplicationException("Error getting permissions on parent directory (" & RootPath & ") : " & ex.Message)
                            End Try
                        End If
                        ' Passing True, True includes both explicit and inherited rules, with
                        ' identities as SIDs, so no account names need resolving for the
                        ' comparison.
                        Dim FilePermissions As List(Of PermissionEntry) = GetUniquePermissions(FileSecurity.GetAccessRules(True, True, GetType(SecurityIdentifier)), False)
                        Dim ParentReason As ResultReasonType = Nothing
                        Dim FileOwnerSid As String = FileSecurity.GetOwner(GetType(SecurityIdentifier)).Value

                        ' Parent-in-file is tested first, so a parent rule with no equal file rule
                        ' gives HasLessPermissionsThanParent even when the file also has extra
                        ' rules. Example: the parent grants a SID Read and the file grants it
                        ' Modify; the first test fails and the reason is Less. Only when that test
                        ' passes is file-in-parent tested, to detect HasMorePermissionsThanParent.
                        StandardParentDirPermissionsMatch = CheckForMatchingPermissions(ParentDirPermissions, FilePermissions, FileOwnerSid)
                        If Not StandardParentDirPermissionsMatch Then
                            ParentReason = ResultReasonType.HasLessPermissionsThanParent
                        Else
                            StandardParentDirPermissionsMatch = CheckForMatchingPermissions(FilePermissions, ParentDirPermissions, FileOwnerSid)
                            If Not StandardParentDirPermissionsMatch Then
                                ParentReason = ResultReasonType.HasMorePermissionsThanParent
                            End If
                        End If

                        ' Both containment tests passed, so the two lists hold the same distinct
                        ' rules, apart from AppliesTo and Inherited.
                        If StandardParentDirPermissionsMatch Then
                            UpdateProgress("File has identical permissions to parent directory so will not be included in results | " & FilePath, False)
                            Continue For
                        End If

                        UpdateProgress("File has different permissions to its parent directory so getting file details and adding to results | " & FilePath, False)
                        Dim Result As New FileResult With {.Path = FilePath,
                                                    .InheritsPermissions = FileInheritsPermissions}
                        PopulateFileDetails(Result, FileInfo, FileSecurity)
                        Result.ResultReason = ParentReason
                        RaiseEvent ResultFound(Result)
                        Continue For
                    Else
                        UpdateProgress("File does not match the current report parameters so will not be included in the results | " & FilePath, False)
                    End If

                Catch ex As Exception
                    ' The error is reported and the loop goes on with the next file.
                    UpdateProgress("Error encountered on file " & FilePath & " : " & ex.Message, True)
                End Try
            Next


            ' Checked again so that a cancel during the file loop skips every subfolder.
            If Cancelled Then
                Return
            End If

            For Each SubDir In Directory.GetDirectories(RootPath)
                RecursiveCheckPermissions(SubDir, CurrentLevel)
                ' One 15 ms pause follows each subfolder call, including calls that return early
                ' because the subfolder was skipped.
                If Settings.ThrottleCpu Then
                    Threading.Thread.Sleep(15)
                End If
            Next

        Catch ex As Exception
            ' Folder-level errors end here, so the caller's loop continues with the next sibling
            ' folder or root.
            UpdateProgress("Error encountered on directory " & RootPath & " : " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when every source entry has at least one target entry with the same access
    ''' type, rights and SID. A single target entry may satisfy several source entries, and an empty
    ''' source list returns True. Entries for S-1-3-0 on either side are compared as if they named
    ''' the file's owner, so such a parent entry matches an explicit entry for the owner on the
    ''' file.
    ''' </summary>
    Private Function CheckForMatchingPermissions(ByVal SourcePermissions As List(Of PermissionEntry),
                                                 ByVal TargetPermissions As List(Of PermissionEntry),
                                                 ByVal FileOwnerSid As String) As Boolean
        For Each Perm As PermissionEntry In SourcePermissions
            Dim PermissionMatch As Boolean = False

            Dim SourcePerm As PermissionEntry = Perm
            If Perm.Sid = "S-1-3-0" Then
                SourcePerm = New PermissionEntry() With {.AccessType = Perm.AccessType,
                                                         .FileSystemRights = Perm.FileSystemRights,
                                                         .Inherited = Perm.Inherited,
                                                         .Sid = FileOwnerSid}
            End If

            For Each FilePermission As PermissionEntry In TargetPermissions
                Dim FilePerm As PermissionEntry = FilePermission
                If FilePermission.Sid = "S-1-3-0" Then
                    FilePerm = New PermissionEntry() With {.AccessType = FilePermission.AccessType,
                                                           .FileSystemRights = FilePermission.FileSystemRights,
                                                           .Inherited = FilePermission.Inherited,
                                                           .Sid = FileOwnerSid}
                End If
                If PermissionsMatch(SourcePerm, FilePerm) Then
                    PermissionMatch = True
                    Exit For
                End If
            Next

            ' The first source entry left without a match ends the search.
            If Not PermissionMatch Then
                Return False
            End If

            'If hasn't failed at this point then all permissions on current item have a match permission on the comparison item
        Next
        Return True
    End Function

    ''' <summary>
    ''' Turns access rules into PermissionEntry objects, one per distinct SID, rights and access
    ''' type. Rules sharing that key are folded together by OR-ing their AppliesTo flags, and
    ''' Inherited is kept from the first rule of each group. With IgnoreFolderOnlyEntries set, rules
    ''' whose AppliesTo does not reach files are left out.
    ''' </summary>
    Private Function GetUniquePermissions(ByVal Permissions As AuthorizationRuleCollection, ByVal IgnoreFolderOnlyEntries As Boolean) As List(Of PermissionEntry)
        Dim UniquePermissions As New List(Of PermissionEntry)
        For Each Perm As FileSystemAccessRule In Permissions
            Dim FilePerm As New PermissionEntry
            FilePerm.Sid = Perm.IdentityReference.Value
            FilePerm.AccessType = Perm.AccessControlType
            FilePerm.Inherited = Perm.IsInherited
            ' Maps the inheritance and propagation flags to the "Applies to" choices of the
            ' Windows security dialog. Any other combination stays Unknown. NoPropagateInherit
            ' ("only within this container") still reaches the folder's own files, so it is ignored.
            Dim Propagation As PropagationFlags = Perm.PropagationFlags And Not PropagationFlags.NoPropagateInherit
            If ((Perm.InheritanceFlags And InheritanceFlags.ContainerInherit) = InheritanceFlags.ContainerInherit) AndAlso
                            ((Perm.InheritanceFlags And InheritanceFlags.ObjectInherit) = InheritanceFlags.ObjectInherit) AndAlso
                            Propagation = PropagationFlags.None Then
                FilePerm.AppliesTo = PermissionEntry.ApplyToOption.ThisFolderSubFoldersAndFiles

            ElseIf Perm.InheritanceFlags = InheritanceFlags.ContainerInherit AndAlso
                    Propagation = PropagationFlags.None Then
                'This folder and sub folders
                FilePerm.AppliesTo = PermissionEntry.ApplyToOption.ThisFolderAndSubFolders

            ElseIf Perm.InheritanceFlags = InheritanceFlags.None AndAlso
                    Propagation = PropagationFlags.None Then
                FilePerm.AppliesTo = PermissionEntry.ApplyToOption.ThisFolderOnly

            ElseIf Perm.InheritanceFlags = InheritanceFlags.ObjectInherit AndAlso
                (Propagation = PropagationFlags.None) Then

                FilePerm.AppliesTo = PermissionEntry.ApplyToOption.ThisFolderAndFiles

            ElseIf ((Perm.InheritanceFlags And InheritanceFlags.ContainerInherit) = InheritanceFlags.ContainerInherit) AndAlso
                    ((Perm.InheritanceFlags And InheritanceFlags.ObjectInherit) = InheritanceFlags.ObjectInherit) AndAlso
                    Propagation = PropagationFlags.InheritOnly Then

                FilePerm.AppliesTo = PermissionEntry.ApplyToOption.SubFoldersAndFilesOnly

            ElseIf Perm.InheritanceFlags = InheritanceFlags.ContainerInherit AndAlso
                Propagation = PropagationFlags.InheritOnly Then
                FilePerm.AppliesTo = PermissionEntry.ApplyToOption.SubFoldersOnly

            ElseIf Perm.InheritanceFlags = InheritanceFlags.ObjectInherit AndAlso
                Propagation = PropagationFlags.InheritOnly Then
                FilePerm.AppliesTo = PermissionEntry.ApplyToOption.FilesOnly
            End If

            ' AppliesTo holds a single option at this point, so each test checks for one of the
            ' four options that reach files. ThisFolderOnly, ThisFolderAndSubFolders,
            ' SubFoldersOnly and Unknown are dropped. Example: a parent rule with only
            ' ContainerInherit maps to ThisFolderAndSubFolders and is skipped.
            If IgnoreFolderOnlyEntries AndAlso (FilePerm.AppliesTo And PermissionEntry.ApplyToOption.FilesOnly) <> PermissionEntry.ApplyToOption.FilesOnly AndAlso
                    (FilePerm.AppliesTo And PermissionEntry.ApplyToOption.SubFoldersAndFilesOnly) <> PermissionEntry.ApplyToOption.SubFoldersAndFilesOnly AndAlso
                    (FilePerm.AppliesTo And PermissionEntry.ApplyToOption.ThisFolderAndFiles) <> PermissionEntry.ApplyToOption.ThisFolderAndFiles AndAlso
                    (FilePerm.AppliesTo And PermissionEntry.ApplyToOption.ThisFolderSubFoldersAndFiles) <> PermissionEntry.ApplyToOption.ThisFolderSubFoldersAndFiles Then
                UpdateProgress("Ignoring permission entry on parent folder for " & FilePerm.Sid & " (" & Perm.FileSystemRights.ToString & ") as it does not apply to files", False)
                Continue For
            Else

                'Try to map from CreateGenericRights to FileSystemRights (Generic not being an option within FileSystemRights for any friendly (i.e read or write) type rights
                Dim newRights As FileSystemRights = Perm.FileSystemRights

                ' A mask of -1, with every bit set, is taken as full control and skips the bit
                ' mapping.
                If newRights = -1 Then
                    newRights = FileSystemRights.FullControl
                Else
                    ' The expanded rights are OR-ed in beside the generic bits, and the two shifts
                    ' then clear the top eight bits, where the generic bits lie. Example:
                    ' GENERIC_READ &H80000000 becomes &H80120089 after the Or, &H12008900 after
                    ' the left shift and &H00120089 after the right shift, which equals
                    ' FILE_GENERIC_READ.
                    newRights = newRights Or MapGenericRightsToFileSystemRights(newRights)

                    newRights <<= 8
                    newRights >>= 8
                End If

                FilePerm.FileSystemRights = newRights

                ' At most one existing entry can share the key, because the list never holds two;
                ' a match merges AppliesTo into that entry instead of adding a new one.
                Dim IsNewEntry As Boolean = True
                For Each Perm2 As PermissionEntry In UniquePermissions
                    If String.Equals(Perm2.Sid, FilePerm.Sid, StringComparison.OrdinalIgnoreCase) AndAlso
                                    Perm2.FileSystemRights = FilePerm.FileSystemRights AndAlso
                                    Perm2.AccessType = FilePerm.AccessType Then
                        IsNewEntry = False
                        'Need to check AppliesTo flags because multiple versions of rights could apply to multiple AppliesTo options
                        Perm2.AppliesTo = Perm2.AppliesTo Or FilePerm.AppliesTo
                    End If
                Next
                If IsNewEntry Then
                    UniquePermissions.Add(FilePerm)
                End If
            End If
        Next

        Return UniquePermissions
    End Function

    ''' <summary>
    ''' Returns only the specific rights implied by the generic bits present, OR-ed together, so
    ''' input without generic bits gives 0. Each branch equals one MappedGenericRights value; for
    ''' example, GENERIC_EXECUTE yields &amp;H1200A0.
    ''' </summary>
    Public Shared Function MapGenericRightsToFileSystemRights(ByVal OriginalRights As FileSystemRights) As FileSystemRights
        Dim newRights As FileSystemRights = 0

        If (OriginalRights And CType(GenericRights.GENERIC_EXECUTE, FileSystemRights)) <> 0 Then
            newRights = newRights Or FileSystemRights.ExecuteFile Or
                FileSystemRights.ReadAttributes Or
                FileSystemRights.ReadPermissions Or
                FileSystemRights.Synchronize
        End If

        If (OriginalRights And CType(GenericRights.GENERIC_READ, FileSystemRights)) <> 0 Then
            newRights = newRights Or FileSystemRights.ReadData Or
                FileSystemRights.ReadExtendedAttributes Or
                FileSystemRights.ReadAttributes Or
                FileSystemRights.ReadPermissions Or
                FileSystemRights.Synchronize
        End If

        If (OriginalRights And CType(GenericRights.GENERIC_WRITE, FileSystemRights)) <> 0 Then
            newRights = newRights Or FileSystemRights.WriteData Or
                FileSystemRights.AppendData Or
                FileSystemRights.WriteExtendedAttributes Or
                FileSystemRights.WriteAttributes Or
                FileSystemRights.ReadPermissions Or
                FileSystemRights.Synchronize
        End If

        If (OriginalRights And CType(GenericRights.GENERIC_ALL, FileSystemRights)) <> 0 Then
            newRights = newRights Or FileSystemRights.FullControl
        End If

        Return newRights
    End Function

    ''' <summary>
    ''' Inherited is also ignored, so an inherited file rule equals the parent's explicit rule it
    ''' came from, and an explicit copy on the file matches as well.
    ''' </summary>
    Private Function PermissionsMatch(ByVal DirPermission As PermissionEntry, ByVal FilePermission As PermissionEntry) As Boolean
        If DirPermission.AccessType = FilePermission.AccessType AndAlso
                            DirPermission.FileSystemRights = FilePermission.FileSystemRights AndAlso
                            String.Equals(DirPermission.Sid, FilePermission.Sid, StringComparison.OrdinalIgnoreCase) Then
            'Currently ignoring AppliesTo option as when reset this is always the most basic type (files and subfolders, specifically blank on file level...)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Owner stays unset unless GetOwners is on. When it is on, Owner ends as Domain\Name, as Name
    ''' alone when the domain is empty, or as the SID string when translation fails.
    ''' </summary>
    Private Sub PopulateFileDetails(ByVal Result As FileResult, ByVal FileInformation As FileInfo, ByVal FileSecurityInfo As FileSecurity)

        With Result
            .Created = FileInformation.CreationTime
            .LastModified = FileInformation.LastWriteTime

            If Settings.GetOwners Then
                Try
                    Dim Sid As SecurityIdentifier = FileSecurityInfo.GetOwner(GetType(SecurityIdentifier))
                    ' The SID string is stored first so that it remains the owner if translation
                    ' throws.
                    .Owner = Sid.Value
                    If _OwnerCache.ContainsKey(Sid.Value) Then
                        ' A cached value may be the SID itself, left by an earlier failed
                        ' translation.
                        Result.Owner = _OwnerCache(Sid.Value)
                    Else
                        Try
                            Dim SecPrincipal As NativeSecurity.SecurityPrincipalInfo = NativeSecurity.TranslateSidToPrincipal(Sid)
                            Dim FullOwner As String = String.Empty
                            If String.IsNullOrEmpty(SecPrincipal.Domain) Then
                                FullOwner = SecPrincipal.Name
                            Else
                                FullOwner = SecPrincipal.Domain & "\" & SecPrincipal.Name
                            End If
                            _OwnerCache.Add(Sid.Value, FullOwner)
                            Result.Owner = FullOwner
                        Catch ex As Exception
                            ' Caching the SID as its own name stops later files with the same
                            ' owner from retrying; rethrowing lets the outer handler report the
                            ' error for this file.
                            If Not _OwnerCache.ContainsKey(Sid.Value) Then
                                _OwnerCache.Add(Sid.Value, Sid.Value)
                            End If
                            Throw
                        End Try
                    End If

                Catch ex As Exception
                    ' An owner error never stops the file from being reported, since the caller
                    ' raises ResultFound after this returns.
                    UpdateProgress("Error getting owner for file " & Result.Path & " : " & ex.Message, True)
                End Try
            End If 'Get owners

        End With
    End Sub

    Public Sub Cancel()
        ' Only sets the flag. The scan notices it at its next folder, file or root check, so the
        ' file in progress is finished first.
        _Cancelled = True
    End Sub

    ''' <summary>
    ''' Every message goes to Log.WriteDebugEntry, which writes only when logging is set up; a
    ''' failed log write propagates from here to the caller.
    ''' </summary>
    Private Sub UpdateProgress(ByVal Message As String, ByVal IsError As Boolean)
        Log.WriteDebugEntry(Message)
        If Settings.RaiseInformationalEvents OrElse IsError Then
            RaiseEvent InformationalUpdate(Now, Message.Trim, IsError)
        End If
    End Sub

End Class
