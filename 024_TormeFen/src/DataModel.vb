' Holds one view flag, LargeViewActive, which starts as True, and notifies bound views of changes
' to it through INotifyPropertyChanged.
Imports System.ComponentModel

Public Class DataModel
    Implements INotifyPropertyChanged

    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private _LargeViewActive As Boolean = True
    Public Property LargeViewActive() As Boolean
        Get
            Return _LargeViewActive
        End Get
        Set(value As Boolean)
            ' The event is raised only on a real change, so a binding that writes back the same
            ' value causes no extra notification.
            If _LargeViewActive <> value Then
                _LargeViewActive = value
                Me.RaisePropertyChanged("LargeViewActive")
            End If
        End Set
    End Property
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
