''' <summary>
''' Holds report options; SubLevelCount defaults to zero and every Boolean flag defaults to False
''' until set.
''' </summary>
Public Class ReportConfiguration

    Property SubLevelCount As Integer = 0
    Property IgnoreSystem As Boolean
    Property OnlyFindNonInheriting As Boolean
    Property OnlyFindDifferentPermissions As Boolean
    Property GetOwners As Boolean
    Property ThrottleCpu As Boolean
    Property RaiseInformationalEvents As Boolean


End Class
