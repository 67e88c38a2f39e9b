' Runs the WPF camera plugin on the test thread's dispatcher and checks how it turns frames into
' image infos and how it reconnects. Pump keeps the dispatcher running so the plugin's timer can
' connect and start the device. Device reads the non-public Dev property, so tests can feed
' bitmaps straight in or check whether the device is running.
Imports System.Reflection
Imports System.Windows.Threading
Imports INPUT___CameraCapture_WPF

Public Class CameraCaptureTests

    ''' <summary>Runs the dispatcher of this thread for the given time, so the plugin's timer ticks.</summary>
    Private Shared Sub Pump(ms As Integer)
        ' PushFrame runs a nested message loop until the timer's single tick clears Continue;
        ' stopping the timer keeps it from ticking again.
        Dim frame As New DispatcherFrame()
        Dim t As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(ms)}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               frame.Continue = False
                           End Sub
        t.Start()
        Dispatcher.PushFrame(frame)
    End Sub

    Private Shared Function Device(p As clsCameraCaptureWpf) As WpfCap.CapDevice
        Return CType(GetType(clsCameraCaptureWpf).GetProperty("Dev", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(p), WpfCap.CapDevice)
    End Function

    <Fact>
    Public Sub Frames_BecomeImageInfos_AndIdsWrapAfter32767()
        Dim p As New clsCameraCaptureWpf
        Dim seen As New List(Of clsImageInfo)
        AddHandler p.ImageChanged, Sub(s, ii) seen.Add(ii)
        p.Connect = True
        p.Run = True
        Pump(400)
        Dim dev = Device(p)
        Assert.NotNull(dev)

        ' Starting from 32767, the next frame wraps the id to 0 and the one after gives 1;
        ' ImageChanged fires inside the Bitmap setter, so exactly one entry is seen at once.
        p.ImageInfo.ImageId = 32767
        seen.Clear()
        dev.Bitmap = New Bitmap(4, 3)
        Assert.Single(seen)
        Assert.Equal(0, p.ImageInfo.ImageId)
        Assert.Equal(New Size(4, 3), p.ImageInfo.ImageSize)
        dev.Bitmap = New Bitmap(4, 3)
        Assert.Equal(1, p.ImageInfo.ImageId)
        p.Dispose()
    End Sub

    <Fact>
    Public Sub Reconnect_StartsARunningDeviceAgain()
        Dim p As New clsCameraCaptureWpf
        p.Connect = True
        Pump(400)
        Dim first = Device(p)
        p.Connect = False
        Pump(400)
        Assert.False(first.IsRunning)
        p.Connect = True
        Pump(400)
        Assert.True(Device(p).IsRunning)
        p.Dispose()
        Assert.False(Device(p) IsNot Nothing AndAlso Device(p).IsRunning)
    End Sub
End Class
