' Describes one access rule in comparable form: SID string, rights, allow or deny, inheritance
' flag and the folders and files it reaches.
Imports System.Security.AccessControl
Public Class PermissionEntry

    Public Property Sid As String
    Public Property FileSystemRights As FileSystemRights
    Public Property AccessType As AccessControlType
    ''' <summary>
    ''' Each option is its own bit, so merged entries can hold several; Unknown marks flag
    ''' combinations that were not mapped.
    ''' </summary>
    <Flags()> _
    Public Enum ApplyToOption
        Unknown = 0
        ThisFolderOnly = &H2
        ThisFolderSubFoldersAndFiles = &H4
        ThisFolderAndSubFolders = &H8
        ThisFolderAndFiles = &H10
        SubFoldersAndFilesOnly = &H20
        SubFoldersOnly = &H40
        FilesOnly = &H80
    End Enum
    Public Sub New()

    End Sub
    Public Property AppliesTo As ApplyToOption
    Public Property Inherited As Boolean

End Class
