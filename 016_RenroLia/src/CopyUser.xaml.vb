' Copies user files through ucCopy1 and logs start and finish. Start has to set the file count and
' the destination text before it calls StartCopy. The destination is a placeholder string that
' names the all-users document directory or the current user's document directory. Cancel,
' Successfully and Finished forward to or from the control, and Finished is raised with this page
' as sender.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports RenroLia.TB.Enumerations

Public Class CopyUser
    Implements Install.IPage

    Public Event Finished(sender As Object, Successfully As TB.Enumerations.ProcessEnum) Implements Install.IPage.Finished
    Public Property Index As Integer Implements Install.IPage.Index
    Public Sub Cancel() Implements Install.IPage.Cancel
        ucCopy1.CancelCopy()
    End Sub

    Public Sub Start() Implements Install.IPage.Start
        ucCopy1.FileCount = Application.FileCountUser
        Application.Log("Copy User.xaml", "Start")
        ' Any value other than Yes falls back to the per-user document directory.
        If Application.AllUsersDestination = TB.Enumerations.YesNoEnum.Yes Then
            ucCopy1.txtDst.Text = "%UserAllDocumentDirectory%%UserFolderName%"
        Else
            ucCopy1.txtDst.Text = "%UserDocumentDirectory%%UserFolderName%"
        End If
        ucCopy1.StartCopy()
    End Sub

    Public ReadOnly Property Successfully As ProcessEnum Implements Install.IPage.Successfully
        Get
            Return ucCopy1.Successfully
        End Get
    End Property

    Private Sub ucCopy1_Finished(sender As Object, Successfully As TB.Enumerations.ProcessEnum) Handles ucCopy1.Finished
        Application.Log("Copy User.xaml", "Finished")
        RaiseEvent Finished(Me, Successfully)
    End Sub
End Class
