''' <summary>
''' Plain record of one event from a permission fix: its time, file path, status label and details,
''' set through the properties or the four-argument constructor.
''' </summary>
Public Class FixActivityLogItem

    Public Property TimeRaised As Date
    Public Property FilePath As String
    Public Property StatusType As String
    Public Property Details As String

    Public Sub New()

    End Sub

    Public Sub New(TimeRaisedDate As Date, FilePathText As String, StatusTypeText As String, DetailsText As String)
        TimeRaised = TimeRaisedDate
        FilePath = FilePathText
        StatusType = StatusTypeText
        Details = DetailsText
    End Sub


End Class
