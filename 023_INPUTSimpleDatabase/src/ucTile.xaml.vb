' A tile that shows an image, title, description and two colours, raising PropertyChanged on each
' real change so bindings refresh. Two turning storyboards, looked up as resources of Grid1 and
' Grid2, share one random start delay so they stay in step. They stop while the pointer is over
' the tile and restart when it leaves. A left press plays a third storyboard, and Clicked is
' raised only when that storyboard completes.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Partial Public Class ucTile
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Shared by every tile, so each new tile draws the next number from one sequence and tiles get
    ''' different delays. The seed is the tick count reduced to the range 0–7999.
    ''' </summary>
    Private Shared Rnd As New Random(Date.Now.Ticks Mod 8000)
    Public Event Clicked(sender As Object, e As EventArgs)

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Next's upper bound is exclusive, so the first delay is 10 to 9999 ms. The same value
        ' goes to both storyboards so the two halves start together.
        Dim iSleepBegin As Double = Rnd.Next(10, 10000)
        st1.BeginTime = TimeSpan.FromMilliseconds(iSleepBegin)
        st2.BeginTime = TimeSpan.FromMilliseconds(iSleepBegin)
    End Sub
    ''' <summary>
    ''' Sets a shorter delay of 10 to 4999 ms for the next Begin, for example on MouseLeave. It does
    ''' not begin the storyboards itself.
    ''' </summary>
    Private Sub st1_Completed(sender As Object, e As EventArgs)
        Dim iSleepBegin As Double = Rnd.Next(10, 5000)
        st1.BeginTime = TimeSpan.FromMilliseconds(iSleepBegin)
        st2.BeginTime = TimeSpan.FromMilliseconds(iSleepBegin)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub


#Region "Properties"

    Dim _Image As System.Windows.Media.ImageSource = Nothing
    Public Property Image As System.Windows.Media.ImageSource
        Get
            Return _Image
        End Get
        Set(value As System.Windows.Media.ImageSource)
            ' This is a reference comparison, so assigning the same ImageSource instance again
            ' raises nothing.
            If _Image Is value Then Return
            _Image = value
            RaisePropertyChanged("Image")
        End Set
    End Property
    Dim _Title As String = ""
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            ' VB string equality treats Nothing and "" as equal, so switching between them raises
            ' no notification.
            If _Title = value Then Return
            _Title = value
            RaisePropertyChanged("Title")
        End Set
    End Property
    Dim _Description As String = ""
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            If _Description = value Then Return
            _Description = value
            RaisePropertyChanged("Description")
        End Set
    End Property
    Dim _ForeColor As System.Windows.Media.Color = System.Windows.Media.Colors.Orange
    Public Property ForeColor As System.Windows.Media.Color
        Get
            Return _ForeColor
        End Get
        Set(value As System.Windows.Media.Color)
            ' Color is a structure compared by value, so an equal colour from another source
            ' raises nothing.
            If _ForeColor = value Then Return
            _ForeColor = value
            RaisePropertyChanged("ForeColor")
        End Set
    End Property


    Dim _BackColor As System.Windows.Media.Color = System.Windows.Media.Colors.OrangeRed
    Public Property BackColor As System.Windows.Media.Color
        Get
            Return _BackColor
        End Get
        Set(value As System.Windows.Media.Color)
            If _BackColor = value Then Return
            _BackColor = value
            RaisePropertyChanged("BackColor")
        End Set
    End Property

#End Region

#Region "Mouse Over"
    ''' <summary>
    ''' Keeps GdX1 and GdX2 the same size as the grid. A zero width, as before the first layout, is
    ''' ignored so the elements are not shrunk to nothing.
    ''' </summary>
    Private Sub Grid_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        Dim grdX = DirectCast(sender, Grid)
        If grdX.RenderSize.Width > 0 Then
            GdX1.Width = grdX.RenderSize.Width
            GdX1.Height = grdX.RenderSize.Height
            GdX2.Width = grdX.RenderSize.Width
            GdX2.Height = grdX.RenderSize.Height
        End If
    End Sub

    ''' <summary>
    ''' Stop resets the animation rather than pausing it, so MouseLeave's Begin replays the
    ''' storyboards from the start.
    ''' </summary>
    Private Sub Grid_MouseEnter(sender As Object, e As MouseEventArgs)
        st1.Stop()
        st2.Stop()
    End Sub

    Private Sub Grid_MouseLeave(sender As Object, e As MouseEventArgs)
        st1.Begin()
        st2.Begin()
    End Sub

#End Region

    ''' <summary>
    ''' Clicked waits for st3_Completed, so listeners react only after the click animation has
    ''' played.
    ''' </summary>
    Private Sub Grid_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        Dim st = DirectCast(LayoutRoot.FindResource("st3"), Storyboard)
        st.Begin()

    End Sub
    Private Sub ucTile_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub st3_Completed(sender As Object, e As EventArgs)
        ' The event args are Nothing, so handlers must not read e.
        RaiseEvent Clicked(Me, Nothing)
    End Sub
    ''' <summary>The turning storyboards are resources (x:Key) of Grid1 and Grid2, not fields.</summary>
    Private ReadOnly Property st1 As Storyboard
        Get
            ' Each access looks the resource up again. FindResource throws if the key is absent.
            Return DirectCast(Grid1.FindResource("st1"), Storyboard)
        End Get
    End Property
    Private ReadOnly Property st2 As Storyboard
        Get
            Return DirectCast(Grid2.FindResource("st2"), Storyboard)
        End Get
    End Property
End Class
