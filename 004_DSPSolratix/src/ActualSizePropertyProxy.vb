' A FrameworkElement that republishes its own rendered width and height as two bindable dependency
' properties, ActualWidthValue and ActualHeightValue. Both are refreshed from RenderSize each time
' the element raises SizeChanged. It also has an Element dependency property. A change to Element
' runs a callback that passes the old and new elements to an overridable hook, which is empty
' here, so subclasses can react. Both size values stay at 0 until the first layout pass raises
' SizeChanged.
Imports System.ComponentModel
Imports System.Windows

Public Class ActualSizePropertyProxy
    Inherits FrameworkElement
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' The property is registered with a static callback, so every change to Element reaches the
    ''' instance hook below, whether it comes from code or from a binding.
    ''' </summary>
    Public Shared ReadOnly ElementProperty As DependencyProperty =
        DependencyProperty.Register("Element", GetType(FrameworkElement), GetType(ActualSizePropertyProxy),
                                    New FrameworkPropertyMetadata(Nothing,
                                                                  New PropertyChangedCallback(AddressOf OnElementChanged)))

    Public Property Element As FrameworkElement
        Get
            Return DirectCast(Me.GetValue(ElementProperty), FrameworkElement)
        End Get
        Set(ByVal value As FrameworkElement)
            Me.SetValue(ElementProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' WPF passes the owner as a DependencyObject, and late-bound conversions recover the proxy and
    ''' the old element. The new element is read back through the property, which already holds the
    ''' new value when this callback runs.
    ''' </summary>
    Private Shared Sub OnElementChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim proxy As ActualSizePropertyProxy = d
        Dim oldElement As FrameworkElement = e.OldValue
        Dim newElement As FrameworkElement = proxy.Element
        proxy.OnElementChanged(oldElement, newElement)
    End Sub

    Protected Overridable Sub OnElementChanged(ByVal oldElement As FrameworkElement, ByVal newElement As FrameworkElement)

    End Sub

    Public Shared ReadOnly ActualWidthValueProperty As DependencyProperty =
        DependencyProperty.Register("ActualWidthValue", GetType(Double), GetType(ActualSizePropertyProxy),
                                    New FrameworkPropertyMetadata(CType(0, Double)))

    Public Shared ReadOnly ActualHeightValueProperty As DependencyProperty =
        DependencyProperty.Register("ActualHeightValue", GetType(Double), GetType(ActualSizePropertyProxy),
                                    New FrameworkPropertyMetadata(CType(0, Double)))

    Public Property ActualWidthValue As Double
        Get
            Return GetValue(ActualWidthValueProperty)
        End Get
        Set(value As Double)
            SetValue(ActualWidthValueProperty, value)
        End Set
    End Property

    Public Property ActualHeightValue As Double
        Get
            Return GetValue(ActualHeightValueProperty)
        End Get
        Set(value As Double)
            SetValue(ActualHeightValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This handles the proxy's own SizeChanged event, so the published values follow this
    ''' element's RenderSize and not the size of Element.
    ''' </summary>
    Private Sub ActualSizePropertyProxy_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        If Me Is Nothing Then
            ActualWidthValue = 0
            ActualHeightValue = 0
        Else
            ActualWidthValue = Me.RenderSize.Width
            ActualHeightValue = Me.RenderSize.Height
        End If
    End Sub
End Class
