''' <summary>
''' Holds one reported file: path, reason reported, owner, timestamps and whether it inherits
''' permissions.
''' </summary>
Public Class FileResult

    Public Property Path As String
    Public Property ResultReason As FilePermissionReporter.ResultReasonType
    Public Property Owner As String
    Public Property LastModified As Date
    Public Property Created As Date
    Public Property InheritsPermissions As Boolean

End Class
