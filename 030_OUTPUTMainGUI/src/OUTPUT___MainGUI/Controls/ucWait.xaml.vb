' Busy indicator control that shows itself and plays the "st1" storyboard from its grid's
' resources while Run is true, and collapses when Run is false. RunAutoOff gives a timed variant.
' Setting it true restarts a four-second DispatcherTimer and sets Run. The Tick handler then stops
' the timer and clears both flags. Caption is a dependency property for label text. The control is
' its own DataContext, so its markup can bind to these properties directly.
Imports OUTPUT___MainGUI.Controls
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media.Animation

Namespace OUTPUT___MainGUI.Controls
Public Class ucWait
    Implements INotifyPropertyChanged


    Public Sub New()
        InitializeComponent()
        DataContext = Me
        ' Fixed auto-off delay used by RunAutoOff, set once when the control is built.
        Tmr.Interval = TimeSpan.FromSeconds(4)
    End Sub

    Private WithEvents Tmr As New Threading.DispatcherTimer

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private _Run As Boolean = False
    Public Property Run As Boolean
        Get
            Return _Run
        End Get
        Set(value As Boolean)
            ' Only real changes act, so assigning the current value neither restarts the animation
            ' nor raises PropertyChanged.
            If Not _Run = value Then
                _Run = value

                Dim Storyboard As Storyboard = MainGrid1.FindResource("st1")
                ' Stopping first makes every switch to true begin the storyboard from its start.
                Storyboard.Stop()
                If _Run Then
                    Me.Visibility = Visibility.Visible
                    Storyboard.Begin()
                Else
                    Me.Visibility = Visibility.Collapsed
                End If

                RaisePropertyChanged("Run")
            End If
        End Set
    End Property

    Private _RunAutoOff As Boolean = False
    Public Property RunAutoOff As Boolean
        Get
            Return _RunAutoOff
        End Get
        Set(value As Boolean)
            _RunAutoOff = value
            If _RunAutoOff Then
                ' Stop then Start resets the countdown, so each true assignment keeps the control
                ' visible for a full four seconds from that moment.
                If Tmr.IsEnabled Then
                    Tmr.Stop()
                End If
                Tmr.Start()
                Run = True
            End If

            RaisePropertyChanged("RunAutoOff")
        End Set
    End Property

    Private Sub Tmr_Tick(sender As Object, e As EventArgs) Handles Tmr.Tick
        Tmr.Stop()
        ' Assigning False only stores the flag and notifies; the timer logic in the setter runs
        ' only for True.
        RunAutoOff = False
        Run = False
    End Sub


    Public Shared ReadOnly CaptionProperty As DependencyProperty = DependencyProperty.Register("Caption", GetType(String), GetType(ucWait), New PropertyMetadata(""))

    Public Property Caption() As String
        Get
            Return GetValue(CaptionProperty)
        End Get
        Set(ByVal value As String)
            SetValue(CaptionProperty, Value)
        End Set
    End Property
End Class
End Namespace
