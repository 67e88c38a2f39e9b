' Runs the application file copy as one wizard page by handing all work to the ucCopy1 control.
' Start passes it the file count, logs, and starts copying; Cancel stops it. The control's result
' is shown through Successfully, and its Finished event is raised again by this page.
Imports System.ComponentModel
Imports RenroLia.TB.Enumerations
Imports RenroLia.Install

Partial Public Class CopyApplication
	Implements IPage
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#Region "IPage Events"
    Public Event Finished(ByVal sender As Object, ByVal Successfully As ProcessEnum) Implements Install.IPage.Finished

    Public Property Index As Integer Implements Install.IPage.Index
#End Region

#Region "IPage Methods"
    Public Sub Cancel() Implements Install.IPage.Cancel
        ucCopy1.CancelCopy()
    End Sub

    Public Sub Start() Implements Install.IPage.Start
        ' The count is set before StartCopy so the control already has it when copying begins.
        ucCopy1.FileCount = Application.FileCountApplication
        Application.Log("Copy Application.xaml", "Start")
        ucCopy1.StartCopy()
    End Sub
    Public ReadOnly Property Successfully As ProcessEnum Implements Install.IPage.Successfully
        Get
            Return ucCopy1.Successfully
        End Get
    End Property
#End Region

    Private Sub ucCopy1_Finished(sender As Object, Successfully As ProcessEnum) Handles ucCopy1.Finished
        Application.Log("Copy Application.xaml", "Finished")
        ' Raised again with Me as sender, so page listeners receive this page and not the inner
        ' control.
        RaiseEvent Finished(Me, Successfully)
    End Sub
End Class
