' A Grid with an extra Tag2 slot and two readiness flags. Loaded sets PublicLoaded and starts a
' 100 ms timer, and the timer's first tick sets PublicLayoutUpdated.
Imports System.Windows.Controls
Imports System.Windows.Threading

Public Class GridWith2Tags
    Inherits Grid
    ''' <summary>
    ''' Using as Bindings target in AdminMode (AddItem)
    ''' </summary>
    Public Tag2 As Object
    Public PublicLoaded As Boolean = False
    Public PublicLayoutUpdated As Boolean = False
    Private WithEvents Tmr As DispatcherTimer
    Public Sub New()
        Tmr = New DispatcherTimer
        Tmr.Interval = TimeSpan.FromMilliseconds(100)
    End Sub
    Private Sub GridWith2Tags_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        PublicLoaded = True
        Tmr.Start()
    End Sub

    Private Sub Tmr_Tick(sender As Object, e As EventArgs) Handles Tmr.Tick

        ' Stopping the timer first makes the tick fire only once per Loaded event.
        Tmr.Stop()
        PublicLayoutUpdated = True
    End Sub

End Class
