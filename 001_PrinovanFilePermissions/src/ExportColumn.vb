''' <summary>
''' A column that Exporter can write, shown in ExportWindow's list by its header text.
''' </summary>
Public Class ExportColumn

    ''' <summary>
    ''' ShareStatus holds whether the file inherits permissions; AccessStatus holds the reason text.
    ''' </summary>
    Public Enum ColumnType
        Path
        AccessStatus
        Owner
        ShareStatus
        CreatedDate
        LastModifiedDate
    End Enum

    Public Property ColType As ColumnType

    Public Sub New(ColType As ColumnType)
        Me.ColType = ColType
    End Sub

    ''' <summary>
    ''' The column's header text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case ColType
            Case ColumnType.AccessStatus
                Return "Access Status"
            Case ColumnType.ShareStatus
                Return "Inherits Permissions"
            Case ColumnType.CreatedDate
                Return "Date Created"
            Case ColumnType.LastModifiedDate
                Return "Date Modified"
            Case Else
                Return ColType.ToString
        End Select
    End Function

End Class
