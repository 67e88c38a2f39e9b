''' <summary>
''' Holds one text value for binding and raises PropertyChanged for Text whenever the setter stores
''' a different reference.
''' </summary>
Public Class clsLog : Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private Sub RaisePropertyChanged(ByVal Title As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Title))
    End Sub

    Public Sub New()

    End Sub

    Private Property _Text As String
    Public Property Text() As String
        Get
            Return Me._Text
        End Get
        Set(ByVal value As String)
            ' IsNot compares references, so an equal string from another instance still raises the
            ' event; Nothing is stored as an empty string.
            If Me._Text IsNot value Then

                Me._Text = value

                If Me._Text = Nothing Then
                    Me._Text = ""
                End If

                Me.RaisePropertyChanged("Text")

            End If
        End Set
    End Property


End Class
