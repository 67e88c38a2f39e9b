' Hosts the startup window that drives plugin loading through a plugin manager object in two timed
' stages. When the window loads, it starts a one-shot timer. The first tick reads or creates
' application.ini, may end other copies of this process, and connects the manager. When the
' manager reports that all available plugins are loaded, the window hides and re-arms the timer,
' and the second tick plays the intro sound and loads settings. StartIndex is the shared state
' that chooses which stage a tick runs; closing the manager starts a second timer that closes this
' window, and a third forces a garbage collection every 30 seconds.
Imports System.ComponentModel
Imports F_SCANT3_Main.TB.Enumerations
Imports MAINInterface.TB.Projects.PluginManager
Imports System.Windows.Forms
Imports System.Windows.Resources
Imports F_SCANT3_Main.TB
Imports F_SCANT3_Main.TB.FileSystem
Imports F_SCANT3_Main.TB.Math
Imports F_SCANT3_Main.TB.SystemMain

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Public Class MainWindow
	Implements INotifyPropertyChanged

#Region "Private Properties"

	''' <summary>
	''' Manager whose events feed the counts and the plugin name shown here; it is created in New,
	''' so every handler can assume it exists.
	''' </summary>
	Private WithEvents cPluginManager As JalteRio.clsPropertyManager
	''' <summary>
	''' One-shot stage timer: each tick stops it, and it runs again only when a handler restarts it.
	''' </summary>
	Private WithEvents TmrStart As Windows.Threading.DispatcherTimer = New Windows.Threading.DispatcherTimer
	''' <summary>
	''' Set only when the Admin ShowPluginManager ini value is exactly "pluginmanager".
	''' </summary>
	Private _ShowManager As Boolean = False
	''' <summary>
	''' 0 makes the next TmrStart tick run Initialize and 1 makes it run StartPluginManager; any
	''' other value makes the tick do nothing.
	''' </summary>
	Private StartIndex As Int32 = 0
	''' <summary>
	''' Value 1, which is also kept when the ini cannot be read, makes Initialize end other
	''' processes that share this process's name.
	''' </summary>
	Private SingleInstance As Int32 = 1
	Private WithEvents TmrClose As Windows.Threading.DispatcherTimer = New Windows.Threading.DispatcherTimer
	Private WithEvents TmrGcCollect As Windows.Threading.DispatcherTimer = New Windows.Threading.DispatcherTimer

#End Region

#Region "Private Events"

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Protected Sub RaisePropertyChanged(ByVal name As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
	End Sub

#End Region

#Region "Public Properties"

	Private _AvailablePluginCount As Int32 = 0
	Private _OperatingPluginCount As Int32 = 0

	Public Property AvailablePluginCount As Int32
		Get
			Return _AvailablePluginCount
		End Get
		Set(value As Int32)
			' Raising only on a real change keeps bound views from refreshing when an equal count
			' is assigned again.
			If Not _AvailablePluginCount = value Then
				_AvailablePluginCount = value
				RaisePropertyChanged("AvailablePluginCount")
			End If
		End Set
	End Property

	Public Property OperatingPluginCount As Int32
		Get
			Return _OperatingPluginCount
		End Get
		Set(value As Int32)
			If Not _OperatingPluginCount = value Then
				_OperatingPluginCount = value
				RaisePropertyChanged("OperatingPluginCount")
			End If
		End Set
	End Property

#End Region

#Region "Private Methods"

	''' <summary>
	''' Deferring startup work by one second lets the window appear before Initialize runs on the
	''' same dispatcher thread.
	''' </summary>
	Private Sub MainWindow_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded

		TmrStart.Interval = TimeSpan.FromMilliseconds(1000)
		TmrStart.Start()

		' Uses the 30 second interval set in New.
		TmrGcCollect.Start()

	End Sub

	''' <summary>
	''' Order matters: the ini must be read first because it sets SingleInstance and _ShowManager
	''' for the next steps, and Connect is set last, after other instances have been ended.
	''' </summary>
	Private Sub Initialize()

		Me.Topmost = False

		CreateOrCheckApplicationIni()

		If SingleInstance = 1 Then
			KillOtherInstance()
		End If

		If _ShowManager Then
			cPluginManager.Show()
		End If

		cPluginManager.Connect = True

	End Sub

	''' <summary>
	''' Ends every process with the same process name, skipping any whose main window handle equals
	''' this process's. A failure on one process, such as one that cannot be read or killed, is
	''' swallowed so the loop goes on to the rest.
	''' </summary>
	Private Sub KillOtherInstance()

		Dim ProcName As String = Process.GetCurrentProcess.ProcessName
		Dim CurrentHandle As IntPtr = Process.GetCurrentProcess.MainWindowHandle

		For Each currentProc As Process In Process.GetProcesses

			Try

				If currentProc.MainWindowHandle = CurrentHandle Then Continue For

				If currentProc.ProcessName = ProcName Then

					Try
						currentProc.Kill()
					Catch ex As Exception

					End Try

				End If

			Catch ex As Exception

			End Try

		Next

	End Sub

	''' <summary>
	''' Second startup stage, run once all available plugins have loaded; the sound plays in the
	''' background so loading does not wait, and a playback failure is ignored.
	''' </summary>
	Private Sub StartPluginManager()
		Try
			My.Computer.Audio.Play(My.Resources.F_SCAN_Intro, AudioPlayMode.Background)
		Catch ex As Exception

		End Try
		cPluginManager.LoadSetting(True)
		cPluginManager.MainConnect = True
	End Sub

#End Region

#Region "Methods"

	''' <summary>
	''' Writes defaults only when application.ini does not exist, so existing values are not
	''' overwritten, and then reads two options. Errors in either block are swallowed, so the fields
	''' keep whatever values they held.
	''' </summary>
	Private Sub CreateOrCheckApplicationIni()
		Dim InitFileInfo As New IO.FileInfo(AppPath() & "application.ini")

		Try
			If InitFileInfo.Exists = False Then
				IniFileModifyValue(InitFileInfo.FullName, "Application configuration", "MaxStackDepth", (-1).ToString)
				IniFileModifyValue(InitFileInfo.FullName, "Application configuration", "OptionPath", "options")
				IniFileModifyValue(InitFileInfo.FullName, "Performance", "InterpolationMode", "0")
				IniFileModifyValue(InitFileInfo.FullName, "Performance", "UserMultiThreadedUpdateGui", "-1")
				IniFileModifyValue(InitFileInfo.FullName, "Performance", "UseGcCollect", "1")
				IniFileModifyValue(InitFileInfo.FullName, "Error handling", "LogDepth", "2")
				IniFileModifyValue(InitFileInfo.FullName, "Error handling", "MeasurePropertyProcessingTime", "0")
				IniFileModifyValue(InitFileInfo.FullName, "Error handling", "AllowCreateDirectories", "0")
				' The default "0" is not "pluginmanager", so a freshly written ini keeps the
				' manager hidden.
				IniFileModifyValue(InitFileInfo.FullName, "Admin", "ShowPluginManager", "0")
				IniFileModifyValue(InitFileInfo.FullName, "Options", "SingleInstance", "1")
			End If
		Catch
		End Try

		Try
			' Each read passes in a preset value ("0" here, "1" before the second read) alongside
			' the section and key.
			Dim ValueStr As String = "0"

			ValueStr = IniFileReadSingleValue(InitFileInfo.FullName, "Admin", "ShowPluginManager", ValueStr)

			If ValueStr = "pluginmanager" Then _ShowManager = True

			ValueStr = "1"
			ValueStr = IniFileReadSingleValue(InitFileInfo.FullName, "Options", "SingleInstance", ValueStr)
			' Any converted value other than 1 turns off ending other instances.
			SingleInstance = myVal(ValueStr)

		Catch ex As Exception
		End Try
	End Sub

#End Region

#Region "Events"

	''' <summary>
	''' Stopping first keeps a slow stage from being entered again by another tick; the handler that
	''' wants the next stage restarts the timer itself.
	''' </summary>
	Private Sub TmrStart_Tick(sender As Object, e As EventArgs) Handles TmrStart.Tick
		TmrStart.Stop()

		Debug.WriteLine("Tick from tmrStart in MainWindow.xaml.vb")

		If StartIndex = 0 Then
			Initialize()
		ElseIf StartIndex = 1 Then
			StartPluginManager()
		End If
	End Sub

	''' <summary>
	''' TmrStart gets its interval in the Loaded handler; the other two timers are only configured
	''' here and are started later.
	''' </summary>
	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		cPluginManager = New JalteRio.clsPropertyManager

		TmrClose.Interval = TimeSpan.FromMilliseconds(1000)
		TmrGcCollect.Interval = TimeSpan.FromSeconds(30)

	End Sub

	Private Sub cPluginManager_AvailablePluginLoaded(ByVal Plugin As IBase, ByVal Active As Boolean, ByVal AssemblyCodeBase As String) Handles cPluginManager.AvailablePluginLoaded
		' The count is read from the manager after each plugin rather than counted here, so it
		' always matches the manager's own total.
		AvailablePluginCount = cPluginManager.AvailablePropertyCount
		If Plugin IsNot Nothing Then
			tblPluginName.Text = Plugin.ClassName
		End If
	End Sub

	Private Sub cPluginManager_AvailablePluginsLoaded() Handles cPluginManager.AvailablePluginsLoaded
		' Switches to stage two: about one second later, the next tick calls StartPluginManager
		' while this window is hidden.
		StartIndex = 1
		TmrStart.Start()
		Me.Hide()
	End Sub

	Private Sub cPluginManager_Closed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles cPluginManager.Closed
		' Closing is delayed by TmrClose's one second interval instead of happening inside the
		' manager's event.
		TmrClose.Start()
	End Sub

	Private Sub cPluginManager_Closing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles cPluginManager.Closing

	End Sub

	Private Sub cPluginManager_ConnectionChangedInfo(ByVal ConnFrom As String, ByVal ConnTo As String, ByVal Active As Boolean) Handles cPluginManager.ConnectionChangedInfo

	End Sub

	Private Sub cPluginManager_OperatingPluginLoaded(ByVal Plugin As IBase, ByVal OperatingCount As Integer, ByVal OperatingCountTotal As Integer, ByVal Active As Boolean) Handles cPluginManager.OperatingPluginLoaded

		If Plugin IsNot Nothing Then
			tblPluginName.Text = Plugin.ClassName
		End If
	End Sub

	''' <summary>
	''' Runs before each operating plugin loads, so the shown count is the manager's total at that
	''' moment; Cancel is left untouched, so loading proceeds.
	''' </summary>
	Private Sub cPluginManager_OperatingPluginLoading(ByVal Plugin As IBase, ByVal OperatingCount As Integer, ByVal OperatingCountTotal As Integer, ByRef Cancel As Boolean) Handles cPluginManager.OperatingPluginLoading
		OperatingPluginCount = cPluginManager.OperatingPropertyCount
	End Sub

	Private Sub cPluginManager_PaintPropertyLoaded(ByVal PaintProp As String, ByVal Active As Boolean) Handles cPluginManager.PaintPropertyLoaded

	End Sub

	Private Sub cPluginManager_PaintPropertySelected(ByVal PaintProp As String) Handles cPluginManager.PaintPropertySelected

	End Sub

	Private Sub TmrClose_Tick(sender As Object, e As EventArgs) Handles TmrClose.Tick
		Me.Close()
	End Sub

	''' <summary>
	''' Forces a full collection every 30 seconds for as long as the window lives, and swallows any
	''' exception.
	''' </summary>
	Private Sub TmrGcCollect_Tick(sender As Object, e As EventArgs) Handles TmrGcCollect.Tick
		Try
			GC.Collect()
		Catch ex As Exception
		End Try
	End Sub

#End Region

End Class
