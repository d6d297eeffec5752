' Wraps a FileResult so it can be bound to a checkable list row. IsChecked notifies the view on
' every assignment, while the reason text is computed from Data through FilePermissionReporter
' each time it is read.
Imports Prinovan.FilePermissions
Imports System.ComponentModel

Public Class FileResultVM
    Implements INotifyPropertyChanged

#Region "Properties"

    Public Property Data As FileResult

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

#End Region

#Region "Exposed File Properties"


    Public ReadOnly Property ResultReasonDisplayText As String
        Get
            ' A missing Data and a ResultReason equal to Nothing (its type's default value) both
            ' give "Unknown" instead of a call to the reporter.
            If Data IsNot Nothing AndAlso Data.ResultReason <> Nothing Then
                Return FilePermissionReporter.GetFriendlyDescriptionForResultReason(Data.ResultReason)
            Else
                Return "Unknown"
            End If
        End Get
    End Property

#End Region


    Public Sub New()

    End Sub

    Public Sub New(ByVal Result As FileResult)
        Data = Result
    End Sub
End Class
