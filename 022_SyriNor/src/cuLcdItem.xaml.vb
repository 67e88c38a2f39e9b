' Shows a single digit by visibility. Setting Value to 0–9 makes the DspGrid child with that index
' visible and collapses the other nine, so DspGrid needs at least ten children in digit order. Any
' other value collapses all ten. Value starts at -1, and the children keep their XAML visibility
' until a different value is set. Assigning the current value returns early, with no refresh and
' no PropertyChanged.
Partial Public Class cuLcdItem
    Inherits System.Windows.Controls.UserControl
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(name))
    End Sub
    Private _Value As Integer = -1
    Property Value As Integer
        Get
            Return _Value
        End Get
        Set(value As Integer)
            If _Value = value Then Exit Property

            _Value = value
            SetValue1()
            RaisePropertyChanged("Value")
        End Set
    End Property

    Private Sub SetValue1()
        For Counter As Integer = 0 To 9
            If Counter = _Value Then
                DspGrid.Children.Item(Counter).Visibility = Windows.Visibility.Visible
            Else
                DspGrid.Children.Item(Counter).Visibility = Windows.Visibility.Collapsed
            End If
        Next
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub


End Class
