' Pairs an export column with a checkbox state for a column-picker list; only IsChecked raises
' PropertyChanged.
Imports Prinovan.FilePermissions
Imports System.ComponentModel

Public Class SelectableColumnVM
    Implements INotifyPropertyChanged

    Public Property Data As ExportColumn

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _IsChecked As Boolean = False

    Public Property IsChecked() As Boolean
        Get
            Return _IsChecked
        End Get
        Set(value As Boolean)
            _IsChecked = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChecked"))
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub New(ColType As ExportColumn.ColumnType, InitialCheckState As Boolean)
        Data = New ExportColumn(ColType)
        ' Set through the property, so the change event fires, although no handler can be attached
        ' yet while the constructor runs.
        IsChecked = InitialCheckState
    End Sub

End Class
