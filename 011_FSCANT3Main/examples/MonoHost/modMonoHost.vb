''' <summary>
''' Starts the plugin manager the way 011 (F-SCANT3 Main) does, without WPF: create the manager,
''' show the editor, Connect (scans the plugins folder); once the plugins are listed, load the last
''' model and switch the main connector on. The program ends when the editor closes.
''' </summary>
Module modMonoHost

    Private WithEvents Manager As JalteRio.clsPropertyManager
    Private WithEvents TmrStart As New Timer With {.Interval = 1000}
    ' Under Mono the Windows Forms message loop doesn't run the WPF dispatcher, so the
    ' DispatcherTimers of plugins (010, 029, 033) would never tick: it is run here between messages.
    Private WithEvents TmrDispatcher As New Timer With {.Interval = 50}

    Sub Main()
        Application.EnableVisualStyles()
        Manager = New JalteRio.clsPropertyManager
        Manager.Show()
        Manager.Connect = True
        TmrDispatcher.Start()
        Application.Run()
    End Sub

    Private Sub Manager_AvailablePluginsLoaded() Handles Manager.AvailablePluginsLoaded
        Console.WriteLine("Plugins found: " & Manager.AvailablePropertyCount)
        TmrStart.Start()
    End Sub

    Private Sub TmrStart_Tick(sender As Object, e As EventArgs) Handles TmrStart.Tick
        TmrStart.Stop()
        Manager.LoadSetting(True)
        Console.WriteLine("Model: " & If(Manager.LastLoadedFile Is Nothing, "(none)", Manager.LastLoadedFile.FullName) & ", plugins running: " & Manager.OperatingPropertyCount)
        Manager.MainConnect = True
    End Sub

    Private Sub TmrDispatcher_Tick(sender As Object, e As EventArgs) Handles TmrDispatcher.Tick
        Dim frame As New System.Windows.Threading.DispatcherFrame
        System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub() frame.Continue = False))
        System.Windows.Threading.Dispatcher.PushFrame(frame)
    End Sub

    Private Sub Manager_Closed(sender As Object, e As FormClosedEventArgs) Handles Manager.Closed
        Application.ExitThread()
    End Sub

End Module
