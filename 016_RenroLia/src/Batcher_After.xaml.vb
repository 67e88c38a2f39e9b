' Points a batch-runner control at a batch description file and exposes it as an installer page,
' passing Start, Cancel, the success state and the Finished event straight through to that
' control. The file is batch_after.xml beside the INI file unless Application.BatcherAfter names a
' file that exists.
Imports System.IO
Imports RenroLia.Install

Partial Public Class Batcher_After
    Implements Install.IPage

    Public Event Finished(ByVal sender As Object, ByVal Successfully As TB.Enumerations.ProcessEnum) Implements Install.IPage.Finished
    Public Property Index As Integer Implements Install.IPage.Index

    Public Sub Cancel() Implements Install.IPage.Cancel
        ucBatch1.Cancel()
    End Sub

    Public Sub Start() Implements Install.IPage.Start
        ucBatch1.Start()
    End Sub

    Public ReadOnly Property Successfully As TB.Enumerations.ProcessEnum Implements Install.IPage.Successfully
        Get
            Return ucBatch1.Successfully
        End Get
    End Property

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ucBatch1.fiBatch = New FileInfo(Path.Combine(Application.IniFile.Directory.FullName, "batch_after.xml"))
        ' The configured path replaces the default only when it is non-empty and the file exists;
        ' otherwise the default stays.
        If Not String.IsNullOrEmpty(Application.BatcherAfter) Then
            If File.Exists(Application.BatcherAfter) Then
                ucBatch1.fiBatch = New FileInfo(Application.BatcherAfter)
            End If
        End If
    End Sub

    Private Sub ucBatch1_Finished(ByVal sender As Object, ByVal Successfully As TB.Enumerations.ProcessEnum) Handles ucBatch1.Finished
        RaiseEvent Finished(Me, Successfully)
    End Sub

End Class
