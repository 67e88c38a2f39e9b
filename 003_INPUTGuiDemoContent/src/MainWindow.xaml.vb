' Fills a window's Container with a random number of ucTest controls, then drives it with two
' dispatcher timers that start once the child grid loads. One timer fires at random intervals and
' clicks a random child while Run is set. The other advances Prg1 every 100 ms. Each Catched event
' from a child advances Prg2, which rolls over into Prg3, and the window shows a win message and
' disables itself once Prg3 passes 99.
Imports System.ComponentModel
Imports System.Timers
Imports System.Windows
Imports System.Windows.Threading
Imports MAINInterface.TB.Projects.PluginManager
Imports MAINInterface.TB.Projects.UIElements.Controls

Public Class MainWindow

    ''' <summary>
    ''' Primary aktiv
    ''' </summary>
    Public Property Run As Boolean

#Region "Privates"
    Private WithEvents Tmr As New DispatcherTimer
    Private WithEvents Tmr2 As New DispatcherTimer

#End Region


#Region "Constructor"

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.



        Tmr.Interval = TimeSpan.FromMilliseconds(1000)
        Tmr2.Interval = TimeSpan.FromMilliseconds(100)

        Container.Children.Clear()

        ' Rnd() is in [0,1), so the upper bound rounds to between 1 and 13, and the inclusive loop
        ' adds 2 to 14 controls.
        For iC = 0 To CInt(Rnd() * 12 + 1)
            Dim Tx = New ucTest
            AddHandler Tx.Catched, AddressOf ucT_Catched
            Container.Children.Add(Tx)

        Next

    End Sub

    Private Sub ucT_Catched(Sender As ucTest)
        Prg2.Value += 1
        If Prg2.Value = 100 Then
            Prg2.Value = 0
            Prg3.Value += 1
            If Prg3.Value > 99 Then
                MessageBox.Show("You won")
                IsEnabled = False
            End If
        End If
        ' Calling the tick handler directly also bumps Prg1 by one for every catch.
        Tmr2_Tick(Nothing, Nothing)
    End Sub

#End Region


    Private Sub Tmr_Tick(sender As Object, e As EventArgs) Handles Tmr.Tick
        ' The next interval is re-rolled before the click, somewhere between 1 and about 5001 ms.
        Tmr.Interval = TimeSpan.FromMilliseconds(Rnd() * 5000 + 1)
        Try
            ' CInt rounds the random index, so the first and last children are picked about half
            ' as often as the others; the empty Catch swallows any exception from the pick or the
            ' click.
            If Run Then CType(Container.Children(CInt(Rnd() * (Container.Children.Count - 1))), ucTest).Click()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LayoutRoot_InputGuiDemoContent_Loaded(sender As Object, e As RoutedEventArgs) Handles LayoutRoot_InputGuiDemoContent.Loaded

    End Sub

    Private Sub Tmr2_Tick(sender As Object, e As EventArgs) Handles Tmr2.Tick
        Dim nextValue As Integer = Prg1.Value + 1
        Prg1.Value = nextValue
    End Sub

    Private Sub ChildGrid_InputGuiDemoContent_Loaded(sender As Object, e As RoutedEventArgs) Handles ChildGrid_InputGuiDemoContent.Loaded
        Tmr.Start()
        Tmr2.Start()
    End Sub
End Class
