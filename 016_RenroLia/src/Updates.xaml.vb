' Installer page that hosts a Windows Forms update control inside a WindowsFormsHost and reports
' back through the IPage Finished event. Start resets the result and restarts TimerStart. On its
' first tick, TimerStart builds frmUpdateSoftware once, places its main panel in the host at
' 380x300, sets Domain and raises Finished. Finished is raised again when the form reports
' availability. Successfully then turns a found update into None. Unloaded detaches and disposes
' the form.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports RenroLia.Install

Partial Public Class Updates
    Implements IPage
    Public Event Finished(ByVal Page As Object, ByVal Success As SELREREX.Enumerations.ProcessEnum) Implements Install.IPage.Finished

    Public Property Index As Integer Implements Install.IPage.Index
    Public Sub Cancel() Implements Install.IPage.Cancel
        Dim sb = CType(LayoutRoot.Resources("storyboardStart"), Storyboard)
        TimerStart.Stop()
        TimerResize.Stop()
    End Sub
    Public Sub Start() Implements Install.IPage.Start
        TimerStart.Stop()
        TimerStart.Start()
        ' The flag is reset on each Start, so Successfully reflects only the current run.
        _UpdateFound = False
        TimerResize.Start()
    End Sub

    Private _UpdateFound As Boolean
    ReadOnly Property Successfully As SELREREX.Enumerations.ProcessEnum Implements Install.IPage.Successfully
        Get
            ' A found update reports None rather than Successfully.
            If _UpdateFound = True Then Return SELREREX.Enumerations.ProcessEnum.None
            Return SELREREX.Enumerations.ProcessEnum.Successfully
        End Get
    End Property
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        Me.TimerResize = New DispatcherTimer()
        Me.TimerResize.Interval = TimeSpan.FromSeconds(1.0)
        Me.TimerResize.Start()

        ' TimerStart is only configured here; the update form is not created until Start runs it.
        Me.TimerStart = New DispatcherTimer()
        Me.TimerStart.Interval = TimeSpan.FromSeconds(1.0)
        ' Hier werden alle Initialisierungen nach dem Aufruf von InitializeComponent() hinzugefügt.
    End Sub


    Private WithEvents fUpdateSoftware As frmUpdateSoftware
    Private Sub fUpdateSoftware_OnDeviceRequest(ByRef PersonalCode As String, ByRef DeviceName As String, ByRef Version As String) Handles fUpdateSoftware.OnDeviceRequest

    End Sub

    Private Sub fUpdateSoftware_OnRestartRequest() Handles fUpdateSoftware.OnRestartRequest

    End Sub

    Private Sub fUpdateSoftware_OnUpdateAvailable(ByVal Available As Boolean) Handles fUpdateSoftware.OnUpdateAvailable
        ' A False report leaves any earlier True in place. Either way Finished is raised with the
        ' current result.
        If Available = True Then _UpdateFound = True
        RaiseEvent Finished(Me, Successfully)
    End Sub

    Private Sub fUpdateSoftware_OnUpdateCheck(ByVal CheckActive As Boolean) Handles fUpdateSoftware.OnUpdateCheck

    End Sub

    Private Sub WindowsFormsHost1_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles WindowsFormsHost1.SizeChanged

    End Sub

    Private Sub Page_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        ' The layout root is 20 px smaller than the page. For example, a 400x320 page gives
        ' 380x300, the same size the hosted panel is given.
        LayoutRoot.Width = Me.ActualWidth - 20
        LayoutRoot.Height = Me.ActualHeight - 20
    End Sub

    Private Sub Updates_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        Me.WindowsFormsHost1.Child = Nothing
        ' The panel is detached from the host before the form is disposed, so the host does not
        ' keep a disposed control.
        If Not fUpdateSoftware Is Nothing Then fUpdateSoftware.Dispose()
        fUpdateSoftware = Nothing
    End Sub


    Private WithEvents TimerResize As DispatcherTimer
    Private WithEvents TimerStart As DispatcherTimer
    Private Sub TimerStart_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerStart.Tick
        TimerStart.Stop()
        Try
            ' The form is built only once. After a later Start, a tick reuses the existing form
            ' and only raises Finished.
            If fUpdateSoftware Is Nothing Then
                fUpdateSoftware = New frmUpdateSoftware
                ' Dock None lets the fixed Width and Height below take effect inside the host.
                fUpdateSoftware.TableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.None
                ' The handler ignores its arguments, so it is called directly with Nothing to size
                ' the layout root before the panel is added.
                Page_SizeChanged(Nothing, Nothing)
                LayoutRoot.VerticalAlignment = VerticalAlignment.Top
                LayoutRoot.HorizontalAlignment = HorizontalAlignment.Left
                fUpdateSoftware.TableLayoutPanelMain.Width = 380
                fUpdateSoftware.TableLayoutPanelMain.Height = 300

                Me.WindowsFormsHost1.Child = fUpdateSoftware.TableLayoutPanelMain
                fUpdateSoftware.Domain = "www.software-vendor.example/update"
            End If

        Catch ex As Exception

        Finally

            ' Finished is raised in Finally, so the page reports Successfully even when building
            ' the form throws.
            RaiseEvent Finished(Me, SELREREX.Enumerations.ProcessEnum.Successfully)
        End Try
    End Sub
End Class
