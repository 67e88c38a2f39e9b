' A WPF animation timeline for GridLength values, such as grid row or column sizes. It moves from
' From to To along an eased curve and always returns star-sized lengths. Only the numeric parts of
' From and To are used, and their unit types are ignored. The From and To dependency properties
' are registered in the shared constructor, before any instance exists. The animation clock calls
' GetCurrentValue on each frame.
Imports System.Windows
Imports System.Windows.Media.Animation

Friend Class GridLengthAnimation
    Inherits AnimationTimeline

    Public Shared ReadOnly FromProperty As DependencyProperty

    Public Shared ReadOnly ToProperty As DependencyProperty

    Public Overrides ReadOnly Property TargetPropertyType() As System.Type
        Get
            Return GetType(GridLength)
        End Get
    End Property

    ''' <summary>
    ''' Freezable requires this method so that WPF can clone the timeline.
    ''' </summary>
    Protected Overrides Function CreateInstanceCore() As System.Windows.Freezable
        Return New GridLengthAnimation
    End Function

    Public Property From As GridLength
        Get
            Return GetValue(FromProperty)
        End Get
        Set(ByVal value As GridLength)
            SetValue(FromProperty, value)
        End Set
    End Property

    Public Property [To] As GridLength
        Get
            Return GetValue(ToProperty)
        End Get
        Set(ByVal value As GridLength)
            SetValue(ToProperty, value)
        End Set
    End Property

    Public Overrides Function GetCurrentValue(ByVal defaultOriginValue As Object, ByVal defaultDestinationValue As Object, ByVal animationClock As AnimationClock) As Object

        Dim fromVal As Double = CType(GetValue(GridLengthAnimation.FromProperty), GridLength).Value
        ' A From value of exactly 1 is replaced by the value the animated property had when the
        ' animation started.
        If fromVal = 1 Then
            fromVal = CType(defaultOriginValue, GridLength).Value
        End If
        Dim toVal As Double = CType(GetValue(GridLengthAnimation.ToProperty), GridLength).Value


        Dim num As Double = animationClock.CurrentProgress.Value

        ' The eased fraction is p² · sin(π/4 · p + π/4). It is 0 at p = 0 and 1 at p = 1, and p =
        ' 0.5 gives 0.25 · sin(3π/8), about 0.23. CurrentProgress must have a value when this
        ' runs.
        Dim num1 As Double = num * Math.Sin(num * DegreeToRadian(45) + DegreeToRadian(45))

        Dim num3 As Double = num * num1

        Dim currentValue As Double = (num3 * (toVal - fromVal)) + fromVal


        Return New GridLength(currentValue, GridUnitType.Star)
    End Function

    Private Function DegreeToRadian(ByVal angle As Double) As Double
        Return (Math.PI * angle / 180.0)

    End Function

    Private Function RadianToDegree(angle As Double) As Double
        Return (angle * (180.0 / Math.PI))
    End Function

    Shared Sub New()

        GridLengthAnimation.FromProperty = DependencyProperty.Register("From", GetType(GridLength), GetType(GridLengthAnimation))

        GridLengthAnimation.ToProperty = DependencyProperty.Register("To", GetType(GridLength), GetType(GridLengthAnimation))

    End Sub
End Class
