' Wraps a WpfCap.CapDevice as an input plugin. It turns the device's property-change notices into
' frame rate events and numbered image records. Changes to Connect or Run do not touch the device
' directly. They restart a 200 ms DispatcherTimer, so a burst of changes leads to one create or
' stop once things settle. During Dispose the same check runs at once instead. Each setter also
' reports to the base class through OnPropertyChanged with this object's Guid.
Imports MAINInterface.TB.Projects.PluginManager

Public Class clsCameraCaptureWpf
    Inherits clsInputTemplate

    Private WithEvents Dev As WpfCap.CapDevice

    Private WithEvents Tmr As New System.Windows.Threading.DispatcherTimer

    Public Event ImageChanged(sender As Object, II As clsImageInfo)
    Public Event FramerateChanged(sender As Object, Framerate As Single)
    Public Event FramerateDirectChanged(sender As Object, FramerateDirect As Single)

    Private _Disposing As Boolean = False

    Private _Framerate As Single
    Private _FramerateDirect As Single

    Public Property Framerate As Single
        Get
            Return _Framerate
        End Get
        Set(value As Single)
            ' The event fires only on a real change, so repeating the same rate stays silent.
            If Not _Framerate = value Then
                _Framerate = value
                RaiseEvent FramerateChanged(Me, _Framerate)
                MyBase.OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Public Property FramerateDirect As Single
        Get
            Return _FramerateDirect
        End Get
        Set(value As Single)
            If Not _FramerateDirect = value Then
                _FramerateDirect = value
                RaiseEvent FramerateDirectChanged(Me, _FramerateDirect)
                MyBase.OnPropertyChanged(Me.Guid)
            End If
        End Set
    End Property

    Public Overrides Property ImageInfo As clsImageInfo
        Get
            Return _ImageInfo
        End Get
        Set(value As clsImageInfo)
            ' Unlike the rate setters, this setter always raises ImageChanged, even if the same
            ' object is assigned again.
            _ImageInfo = value
            RaiseEvent ImageChanged(Me, _ImageInfo)
            MyBase.OnPropertyChanged(Me.Guid)
        End Set
    End Property

    Public Sub New()
        _ImageInfo = New clsImageInfo
        Me.ClassDescription = "read camera signal over DirectShow filter"
        Tmr.Interval = TimeSpan.FromMilliseconds(200)
    End Sub

    Public Overrides Property Connect As Boolean
        Get
            Return MyBase.Connect
        End Get
        Set(value As Boolean)
            MyBase.Connect = value
            CheckConnectAndRun()
        End Set
    End Property

    Public Overrides Property Run As Boolean
        Get
            Return MyBase.Run
        End Get
        Set(value As Boolean)
            MyBase.Run = value
            CheckConnectAndRun()
        End Set
    End Property

    Private Sub CheckConnectAndRun()
        If _Disposing Then
            CheckConnectAndRunNow()
        Else
            ' Stopping before starting resets the interval, so Connect at 0 ms and Run at 50 ms
            ' give a single tick at 250 ms.
            Tmr.Stop()
            Tmr.Start()
        End If
    End Sub

    Private Sub CheckConnectAndRunNow()
        ' Only the connect flag is checked here. A stopped device is dropped, so the next connect
        ' makes a new one.
        If Not _Connect Then
            If Dev IsNot Nothing Then Dev.Stop() : Dev = Nothing
        Else
            If Dev Is Nothing Then Dev = New WpfCap.CapDevice
        End If
    End Sub

    Private Sub Tmr_Tick(sender As Object, e As EventArgs) Handles Tmr.Tick
        ' The timer is stopped first so each restart leads to just one check.
        Tmr.Stop()
        CheckConnectAndRunNow()
    End Sub

    Private Sub Dev_OnNewBitmapReady(sender As Object, e As EventArgs) Handles Dev.OnNewBitmapReady

    End Sub

    ''' <summary>
    ''' The device reports changes by property name, and only these three names are passed on.
    ''' </summary>
    Private Sub Dev_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles Dev.PropertyChanged
        Select Case e.PropertyName
            Case "Framerate"
                Framerate = Dev.Framerate

            Case "FramerateDirect"
                FramerateDirect = Dev.FramerateDirect

            Case "Bitmap"
                Dim II As New clsImageInfo
                ' Image IDs count up from the last frame and go back to 0 after 32767, so 32767 is
                ' followed by 0.
                If _ImageInfo IsNot Nothing Then II.ImageId = _ImageInfo.ImageId + 1
                If II.ImageId > 32767 Then II.ImageId = 0
                II.Image = Dev.Bitmap
                ImageInfo = II
        End Select
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' _Disposing is set before Run and Connect change, so when disposing is True their setters
        ' stop and drop the device right away instead of waiting for the timer.
        _Disposing = disposing
        Run = False
        Connect = False
        ' Covers the case where disposing is False, when the timer has not yet run and Dev may
        ' still be set.
        If Dev IsNot Nothing Then Dev.Stop()
        MyBase.Dispose(disposing)
    End Sub

End Class
