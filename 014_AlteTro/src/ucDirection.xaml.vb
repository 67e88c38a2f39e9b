' A WPF user control that exposes two dependency properties: an integer SelectedIndex, which
' defaults to 0, and a Direction value taken from the nested enum, which defaults to None. A
' change to Direction goes through a shared metadata callback to an overridable instance method,
' so a derived control can react to the old and new values.
Imports System.ComponentModel
Imports System.Windows

Public Class ucDirection


    Public Shared ReadOnly SelectedIndexProperty As DependencyProperty = DependencyProperty.Register("SelectedIndex", GetType(Integer), GetType(ucDirection), New FrameworkPropertyMetadata(0))
    Public Property SelectedIndex As Integer
        Get
            Return GetValue(SelectedIndexProperty)
        End Get
        Set
            SetValue(SelectedIndexProperty, Value)
        End Set
    End Property


    ''' <summary>
    ''' Each Description attribute holds the display text for its value; Both's value 3 equals
    ''' FromDevice Or ToDevice (1 Or 2).
    ''' </summary>
    Public Enum DirectionAdvanced
        <Description("None")> None = 0
        <Description("Receive from device")> FromDevice = 1
        <Description("Send to device")> ToDevice = 2
        <Description("Both directions")> Both = 3
    End Enum


    ''' <summary>
    ''' Because the metadata registers OnDirectionChanged, WPF calls it only when the stored value
    ''' actually changes, not when the same direction is assigned again.
    ''' </summary>
    Public Shared ReadOnly DirectionProperty As DependencyProperty = DependencyProperty.Register("Direction", GetType(DirectionAdvanced), GetType(ucDirection), New FrameworkPropertyMetadata(DirectionAdvanced.None, AddressOf OnDirectionChanged))

    Public Property Direction As DirectionAdvanced
        Get
            Return GetValue(DirectionProperty)
        End Get
        Set
            SetValue(DirectionProperty, Value)
        End Set
    End Property

    Private Shared Sub OnDirectionChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim uc As ucDirection = DirectCast(d, ucDirection)
        ' When the callback runs, uc.Direction already returns the new value; OldValue comes boxed
        ' from the event args.
        uc.OnDirectionChanged(e.OldValue, uc.Direction)


    End Sub

    Protected Overridable Sub OnDirectionChanged(oldDirection As DirectionAdvanced, newDirection As DirectionAdvanced)

    End Sub

End Class
