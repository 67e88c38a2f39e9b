''' <summary>
''' Fills the window from assembly metadata. It shows the product name as the caption, the version
''' and description, and the executing assembly's file path and last write time, taken from its
''' CodeBase URI.
''' </summary>
Public Class frmMain
    Private Sub frmAbout_Load(sender As Object, e As EventArgs) Handles MyBase.Load


        Me.Text = My.Application.Info.ProductName
        Me.lblVersion.Text = "Version: " & My.Application.Info.Version.ToString
        Me.lblWriteDate.Text = "Last write date: " & New System.IO.FileInfo(New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath).LastWriteTime.ToString
        Me.txtFile.Text = "File: " & New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath
        Me.lblDescription.Text = My.Application.Info.Title & vbNewLine & My.Application.Info.Description

    End Sub
End Class
