' Window part with a bindable Run flag that it passes on to its ucWaves1 control, telling
' listeners of each change through INotifyPropertyChanged.
Imports System.ComponentModel

Public Class WndFullScreen
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private _Run As Boolean = False
    Public Property Run As Boolean
        Get
            Return _Run
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change is passed on and raised, so setting the same value twice fires no
            ' event.
            If Not _Run = value Then
                _Run = value
                ucWaves1.Run = _Run
                RaisePropertyChanged("Run")
            End If
        End Set
    End Property
End Class
