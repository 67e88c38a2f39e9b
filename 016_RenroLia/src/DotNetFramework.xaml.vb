' Plays a fade-in storyboard for the logo and then reports success. Start looks up
' storyboardBlendIn in LayoutRoot's resources and begins it, and its completion raises Finished.
' Successfully always returns Successfully, and Cancel does nothing.
Option Strict On
Option Explicit On

Imports System.Windows

Public Class DotNetFramework
    Implements Install.IPage
    Public Event Finished(sender As Object, Successfully As TB.Enumerations.ProcessEnum) Implements Install.IPage.Finished
    Public Property Index As Integer Implements Install.IPage.Index

    Public Sub Cancel() Implements Install.IPage.Cancel

    End Sub

    Public Sub Start() Implements Install.IPage.Start
        ' DirectCast throws InvalidCastException if this resource is not a Storyboard.
        Dim sb As Media.Animation.Storyboard = DirectCast(Me.LayoutRoot.Resources("storyboardBlendIn"), Media.Animation.Storyboard)
        sb.Begin()
    End Sub
    Public ReadOnly Property Successfully As TB.Enumerations.ProcessEnum Implements Install.IPage.Successfully
        Get
            Return TB.Enumerations.ProcessEnum.Successfully
        End Get
    End Property
    ''' <summary>
    ''' This handler has no Handles clause, so it runs only if it is attached to the storyboard's
    ''' Completed event.
    ''' </summary>
    Private Sub storyboardBlendIn_Completed(sender As Object, e As EventArgs)
        RaiseEvent Finished(Me, Successfully)
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' The logo starts fully transparent so the storyboard can blend it in.
        Me.imgLogo.Opacity = 0
        ' Add any initialization after the InitializeComponent() call.

    End Sub


End Class
