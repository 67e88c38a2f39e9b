' Stand-in for the Extended WPF Toolkit's Xceed.Wpf.Toolkit.ChildWindow; written from its one use in
' 014_AlteTro (ucDevicePage.xaml: WindowState, WindowStartupLocation, IsModal, content).
' It shows its content while WindowState is Open and hides it when Closed; it draws no window frame.

Namespace Xceed.Wpf.Toolkit

    ''' <summary>Open or closed state of a ChildWindow.</summary>
    Public Enum WindowState
        Closed
        Open
    End Enum

    ''' <summary>Where a ChildWindow is placed when it opens.</summary>
    Public Enum WindowStartupLocation
        Center
        Manual
    End Enum

    ''' <summary>A content host shown while WindowState is Open.</summary>
    Public Class ChildWindow
        Inherits ContentControl

        Public Shared ReadOnly WindowStateProperty As DependencyProperty =
            DependencyProperty.Register("WindowState", GetType(WindowState), GetType(ChildWindow),
                                        New FrameworkPropertyMetadata(WindowState.Closed, AddressOf OnWindowStateChanged))

        Public Shared ReadOnly WindowStartupLocationProperty As DependencyProperty =
            DependencyProperty.Register("WindowStartupLocation", GetType(WindowStartupLocation), GetType(ChildWindow),
                                        New FrameworkPropertyMetadata(WindowStartupLocation.Manual))

        Public Shared ReadOnly IsModalProperty As DependencyProperty =
            DependencyProperty.Register("IsModal", GetType(Boolean), GetType(ChildWindow), New FrameworkPropertyMetadata(False))

        Public Sub New()
            Visibility = Visibility.Collapsed
        End Sub

        Public Property WindowState As WindowState
            Get
                Return CType(GetValue(WindowStateProperty), WindowState)
            End Get
            Set(value As WindowState)
                SetValue(WindowStateProperty, value)
            End Set
        End Property

        Public Property WindowStartupLocation As WindowStartupLocation
            Get
                Return CType(GetValue(WindowStartupLocationProperty), WindowStartupLocation)
            End Get
            Set(value As WindowStartupLocation)
                SetValue(WindowStartupLocationProperty, value)
            End Set
        End Property

        Public Property IsModal As Boolean
            Get
                Return CBool(GetValue(IsModalProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsModalProperty, value)
            End Set
        End Property

        Private Shared Sub OnWindowStateChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim w As ChildWindow = CType(d, ChildWindow)
            w.Visibility = If(CType(e.NewValue, WindowState) = WindowState.Open, Visibility.Visible, Visibility.Collapsed)
        End Sub

    End Class

End Namespace
