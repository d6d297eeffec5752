''' <summary>
''' Display row for a log entry, holding its time, its text and an error flag.
''' </summary>
Public Class LogItemVM

    Public Property RaisedAt As Date
    Public Property IsError As Boolean

    Public ReadOnly Property TypeDisplayText As String

        Get
            ' The type label comes from IsError alone, so an entry is either "Error" or
            ' "Informational".
            If IsError Then
                Return "Error"
            Else
                Return "Informational"
            End If
        End Get
    End Property

    Public Property Details As String

    Public Sub New()

    End Sub

    Public Sub New(RaisedAtDate As Date, DetailsText As String, IsErrorMessage As Boolean)
        RaisedAt = RaisedAtDate
        IsError = IsErrorMessage
        Details = DetailsText
    End Sub

End Class
