' Runs a batch definition before installation by passing the work to ucBatch1. Start, Cancel and
' Successfully forward to that control, and its Finished event is raised again with this page as
' sender. The constructor picks the XML batch file: batch_before.xml in the ini file's directory
' by default, replaced by Application.BatcherBefore only when that setting is non-empty and the
' file exists.
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.Xml
Imports System.Xml.XPath
Imports RenroLia.TB.Enumerations

Public Class Batcher_Before
    Implements Install.IPage
    Public Event Finished(sender As Object, Successfully As TB.Enumerations.ProcessEnum) Implements Install.IPage.Finished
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
        ucBatch1.fiBatch = New FileInfo(IO.Path.Combine(Application.IniFile.Directory.FullName, "batch_before.xml"))
        ' An empty setting or a path to a missing file keeps the default batch file chosen above.
        If Not String.IsNullOrEmpty(Application.BatcherBefore) Then
            If File.Exists(Application.BatcherBefore) Then
                ucBatch1.fiBatch = New FileInfo(Application.BatcherBefore)
            Else
                'File noch nicht da
            End If
        Else
            'Pfad nicht gesetzt
        End If
    End Sub

    ''' <summary>
    ''' Raising the event again with Me as sender lets the host identify the page instead of the
    ''' inner control.
    ''' </summary>
    Private Sub ucBatch1_Finished(sender As Object, Successfully As TB.Enumerations.ProcessEnum) Handles ucBatch1.Finished
        RaiseEvent Finished(Me, Successfully)
    End Sub
End Class
