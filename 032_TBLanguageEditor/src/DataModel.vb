'''<summary>
''' General object holding application data for the UI to bind to.
'''</summary>
Public Class DataModel
    Implements System.ComponentModel.INotifyPropertyChanged

    Private _DetailViewActive As Boolean = False

    '''<summary>
    ''' Standard PropertyChanged event, implied by INotifyPropertyChanged.
    '''</summary>
    Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    '''<summary>
    ''' A helper to raise a PropertyChanged event
    '''</summary>
    '''<param name="name">Name of changed property</param>
    Protected Sub RaisePropertyChanged(name As String)
        ' Raised on the calling thread; without subscribers RaiseEvent does nothing.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub


    Public Property DetailViewActive As Boolean
        Get
            Return _DetailViewActive
        End Get
        Set(ByVal Value As Boolean)
            ' Raising only on a real change stops bindings from refreshing, and two-way
            ' bindings from looping, when the same value is set again.
            If _DetailViewActive <> Value Then
                _DetailViewActive = Value
                RaisePropertyChanged("DetailViewActive")
            End If
        End Set
    End Property


End Class
