' Re-enables ACL inheritance on a file and optionally strips its explicit access rules. Only the
' access section is read, edited in memory, then written back once.
Imports System.Security.Principal
Imports System.IO
Imports System.Security.AccessControl

Public Class PermissionManager

    Shared Sub SetFileToInherit(FilePath As String, RemoveExplicit As Boolean)
        Log.WriteDebugEntry("Modifying permissions for file " & FilePath)
        Dim fInfo As New FileInfo(FilePath)

        Dim FS As FileSecurity = fInfo.GetAccessControl(AccessControlSections.Access)
        ' Turns protection off so the file inherits its parent's rules; the second argument only
        ' matters when protecting.
        FS.SetAccessRuleProtection(False, False)
        If RemoveExplicit Then
            Log.WriteDebugEntry("Removing non inherited permissions...")
            Dim DeleteCount As Integer = 0
            ' Both explicit and inherited rules are fetched, keyed by SID; the loop skips
            ' inherited ones itself.
            Dim RuleCollection As AuthorizationRuleCollection = FS.GetAccessRules(True, True, GetType(SecurityIdentifier))
            For i As Integer = RuleCollection.Count - 1 To 0 Step -1
                Dim fsAce As FileSystemAccessRule = CType(RuleCollection.Item(i), FileSystemAccessRule)
                If Not fsAce.IsInherited Then
                    'Remove
                    FS.RemoveAccessRuleSpecific(fsAce)
                    DeleteCount += 1
                End If
            Next
            Log.WriteDebugEntry("Removed " & DeleteCount & " entries from ACL as they were not inherited")
        End If
        Log.WriteDebugEntry("Applying updated permissions to file...")
        ' Until here every change lives only in FS.
        fInfo.SetAccessControl(FS)
        Log.WriteDebugEntry("Permissions applied successfully")
    End Sub

End Class
