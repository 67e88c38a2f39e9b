' Final wizard page that shows the install or uninstall result and can launch the installed
' program. Start replays the intro storyboard, works out _Successfully from
' Application.MainApplicationExe and the uninstaller flag, adjusts the visible texts, and raises
' Finished at once. When the storyboard completes, the result tints StartAppGrid.
Imports System.Windows
Imports System.Windows.Controls

Imports RenroLia.TB
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports RenroLia.MainWindow
Imports RenroLia.TB.Enumerations
Imports System.Web
Imports System.ComponentModel
Imports RenroLia.Install

Partial Public Class Finish
	Implements IPage

#Region "IPage Events"
    Public Event Finished(ByVal sender As Object, ByVal Successfully As ProcessEnum) Implements IPage.Finished

    Public Property Index As Integer Implements IPage.Index
    Private WithEvents fUpdateSoftware As frmUpdateSoftware
    Private _Successfully As ProcessEnum = Enumerations.ProcessEnum.None
#End Region

#Region "IPage Methodes"
    Public Sub Cancel() Implements IPage.Cancel
        ' Stopping the storyboard is all Cancel does; the stored result stays as it is.
        Dim b As Storyboard = LayoutRoot.Resources("storyboardStart")
        b.Stop()
    End Sub

    Public Sub Start() Implements IPage.Start
        Dim b As Storyboard = LayoutRoot.Resources("storyboardStart")
        ' Stopping before Begin makes a repeated Start replay the animation from its beginning.
        b.Stop()
        b.Begin()

        If Application.MainApplicationExe IsNot Nothing Then
            txtFileName.Text = Application.MainApplicationExe.FullName
            _Successfully = Enumerations.ProcessEnum.Successfully
        Else
            ' With no executable outside uninstaller mode, the page fails and hides the OK image;
            ' in uninstaller mode the block below decides the result.
            If Application.IsUninstaller = 0 Then
                imgOk.Visibility = Visibility.Hidden
                _Successfully = Enumerations.ProcessEnum.Failed
            End If
        End If


        ' Uninstaller mode overrides any earlier result, so this page then always reports
        ' Successfully and shows the uninstall text.
        If Application.IsUninstaller Then
            _Successfully = Enumerations.ProcessEnum.Successfully
            txtFileName.Visibility = Visibility.Hidden
            txtFinish.Visibility = Visibility.Hidden
            txtFinishUninstaller.Visibility = Visibility.Visible
        End If
        ' Finished fires as soon as Start runs, without waiting for the storyboard.
        RaiseEvent Finished(Me, Successfully)

    End Sub
    Public ReadOnly Property Successfully As ProcessEnum Implements IPage.Successfully
        Get
            Return _Successfully
        End Get
    End Property
#End Region

#Region "storyboardStart_Completed"
    Private Sub storyboardStart_Completed(sender As Object, e As System.EventArgs)
        Try


            ' Every result except Failed, including None, gets the neutral tint. Alpha 30 of 255
            ' keeps both tints faint, black here and red for failure.
            If Not _Successfully = Enumerations.ProcessEnum.Failed Then
                txtBad.Visibility = Visibility.Hidden
                StartAppGrid.Background = New SolidColorBrush(Color.FromArgb(30, 0, 0, 0))
            Else
                txtBad.Visibility = Visibility.Visible
                StartAppGrid.Background = New SolidColorBrush(Color.FromArgb(30, 255, 0, 0))
            End If
            ' The failure text stays hidden in uninstaller mode whatever the result.
            If Application.IsUninstaller Then
                txtBad.Visibility = Visibility.Hidden
            End If
        Catch ex As Exception

        End Try

    End Sub
#End Region

    Private Sub btnStartApplication_Click(sender As Object, e As RoutedEventArgs) Handles btnStartApplication.Click
        Try
            ' When no executable was found, this access throws, and the empty Catch makes the
            ' click do nothing.
            Process.Start(Application.MainApplicationExe.FullName)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SaveLog()
    End Sub

End Class
