' Declares the ball user control with a BallColor dependency property defaulting to yellow. The
' shared constructor registers it, so the field is set before any instance reads it.
Imports System
Imports System.Windows
Imports System.Timers
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.ComponentModel

Partial Public Class ucBallControl
    Inherits UserControl

    Shared Sub New()
        BallColorProperty = DependencyProperty.Register("BallColor", GetType(Color), GetType(ucBallControl),
            New FrameworkPropertyMetadata(Colors.Yellow))
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property BallColor() As Color
        Get
            Dim oColor As Object = GetValue(BallColorProperty)

            ' Falls back to a default Color if the stored value is Nothing.
            If oColor Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(oColor, Color)
            End If
        End Get
        Set(value As Color)
            SetValue(BallColorProperty, value)
        End Set
    End Property

    Public Shared ReadOnly BallColorProperty As DependencyProperty

End Class
