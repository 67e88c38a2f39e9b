' Stand-in for WpfCap.CapDevice, the customised DirectShow camera device that 018 drives.
' There is no camera here: the device only reports that it runs and passes on a bitmap that
' is handed to it, with the change notifications the plugin listens to. Members are the ones
' 018 calls.
Imports System.ComponentModel

Namespace WpfCap
    Public Class CapDevice
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Event OnNewBitmapReady(sender As Object, e As EventArgs)

        ''' <summary>True from creation until Stop.</summary>
        Public ReadOnly Property IsRunning As Boolean = True

        Private _Framerate As Single
        Public Property Framerate As Single
            Get
                Return _Framerate
            End Get
            Set(value As Single)
                _Framerate = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Framerate"))
            End Set
        End Property

        Private _FramerateDirect As Single
        Public Property FramerateDirect As Single
            Get
                Return _FramerateDirect
            End Get
            Set(value As Single)
                _FramerateDirect = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FramerateDirect"))
            End Set
        End Property

        Private _Bitmap As System.Drawing.Bitmap
        ''' <summary>The latest frame. A frame is delivered only while the device runs.</summary>
        Public Property Bitmap As System.Drawing.Bitmap
            Get
                Return _Bitmap
            End Get
            Set(value As System.Drawing.Bitmap)
                If Not IsRunning Then Return
                _Bitmap = value
                RaiseEvent OnNewBitmapReady(Me, EventArgs.Empty)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Bitmap"))
            End Set
        End Property

        Public Sub [Stop]()
            _IsRunning = False
        End Sub
    End Class
End Namespace

Namespace WpfCap
    ''' <summary>Stand-in for the DirectShow IPin interface; only named by IEnumPins.Next.</summary>
    Friend Interface IPin
    End Interface
End Namespace
