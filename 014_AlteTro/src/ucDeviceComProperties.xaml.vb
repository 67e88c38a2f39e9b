' Configures and runs one device link, either a serial port or telnet, and feeds received bytes
' into a shared queue for the rest of the terminal. Connect sets IsConnected on the dispatcher;
' its property callback starts a 250 ms timer whose tick calls ConnectWithAsync or DisconnectNow,
' and the connect work is marshalled back to the UI thread. A reader thread polls the port and
' pushes completed bursts into DataItems. Outgoing data goes from OnDataReceivedFromUser through a
' BackgroundWorker to a locked queue drained by a writer thread. Settings live in XML files under
' Settings/SerialPort, and a timer-driven state machine handles device auto-detection.
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class ucDeviceComProperties
    Implements IDisposable
    Implements INotifyPropertyChanged
    Implements ITerminalDsp
    ''' <summary>
    ''' Created once in Init and reconfigured in place by SetPortProperties rather than replaced, so
    ''' the same instance is reopened on every serial connect.
    ''' </summary>
    Private WithEvents _com As SerialPort
    ''' <summary>
    ''' Delays the first settings load: started on Loaded, it sleeps 150 ms, and its completion
    ''' handler, back on the UI thread, calls LoadAutoDetectionFile.
    ''' </summary>
    Private WithEvents BWStart As New BackgroundWorker
    Public Event OkPressed()
    Public Event SettingsLoaded(ByVal sender As ucDeviceComProperties, ByVal fi As System.IO.FileInfo)
    Public Event SettingsSaved(ByVal sender As ucDeviceComProperties, ByVal fi As System.IO.FileInfo)
    Public Event InCountChanged(ByVal sender As ucDeviceComProperties, ByVal value As Integer)
    Public Event OutCountChanged(ByVal sender As ucDeviceComProperties, ByVal value As Integer)
    Public Event ErrorMessage(ByVal sender As ucDeviceComProperties, ByVal ex As Exception)
    Public Event ConnectionChanged(ByVal sender As ucDeviceComProperties, PortName As String, IsConnected As Boolean)
    ''' <summary>
    ''' Reports progress text such as "Connect" or "Portscan COM3", with an optional related object
    ''' such as the port or a clsPortInfo.
    ''' </summary>
    Public Event Processing(sender As ucDeviceComProperties, Message As String, obj As Object)
    ''' <summary>
    ''' Timestamp taken in ConnectNow; BwUpdateStatusSlow subtracts it from the current time about
    ''' once a second to fill ConnectedTime.
    ''' </summary>
    Private _StartConnection As Date
    ''' <summary>
    ''' Re-arms itself after each one-second sleep while connected, acting as the clock for
    ''' ConnectedTime.
    ''' </summary>
    Private WithEvents BwUpdateStatusSlow As New BackgroundWorker
    ''' <summary>
    ''' Rescans the system port names every 10 s, or every 70 s while connected, and marks each
    ''' clsPortInfo as available or not.
    ''' </summary>
    Private WithEvents BwUpdatePortAvailable As New BackgroundWorker
    ''' <summary>
    ''' Drains outgoing ToDevice items from DataItems into WriteData; its completion handler
    ''' restarts it while such items remain.
    ''' </summary>
    Private WithEvents BwSendToDevice As New BackgroundWorker
    ''' <summary>
    ''' Runs ReaderThreadProcess; a new thread is created only when the previous one has ended.
    ''' </summary>
    Private ThUpdateState As Thread
    ''' <summary>
    ''' Set from CalculateDelayForReadOut on every connect, e.g. 1 ms at 9600 baud with 8 data bits
    ''' and one stop bit.
    ''' </summary>
    Private _DelayForReceiveCheckMilliSeconds As Integer = 100 '0.10 Seconds
    ''' <summary>
    ''' Pending outgoing byte arrays for the serial path. WriteData appends and WriterThreadProcess
    ''' removes from the front, both under WriteSync, so arrays go out in the order they were
    ''' queued.
    ''' </summary>
    Private LWriteData As New List(Of Byte())
    Private WriteSync As New Object
    Private WriteThread As Thread
    ''' <summary>
    ''' Bound as the port combo's ItemsSource. RefreshComPorts replaces it with a sorted copy and
    ''' rebinds, so a reference to an older list goes stale after a refresh.
    ''' </summary>
    Private LPorts As New List(Of clsPortInfo)
    ''' <summary>
    ''' Debounce timer for DeviceTitle edits, created lazily in OnDeviceTitleChanged.
    ''' </summary>
    Private WithEvents TmrUpdateTitle As DispatcherTimer
    ''' <summary>
    ''' Steps the auto-detect state machine; its Tag holds the name of the next step.
    ''' </summary>
    Private WithEvents TmrAutoDetect As DispatcherTimer
    ''' <summary>
    ''' Plain mirror of the IsConnected dependency property, written by its change callback, so the
    ''' reader thread and BackgroundWorkers can test the state without going through the dispatcher.
    ''' </summary>
    Private _IsConnected As Boolean
    Private _LDevice As New List(Of String)
    Property PluginIndex As Integer Implements ITerminalBase.PluginIndex
    ''' <summary>
    ''' True while the active link is telnet. ReadData, WriteData and the reader and writer threads
    ''' branch on it, and chkTelnet_Checked and ConnectNow keep it in step with the check box.
    ''' </summary>
    Private _IsTelnetMode As Boolean = False
    ''' <summary>
    ''' Decouples a change of IsConnected from the connect or disconnect work: the callback starts
    ''' this timer, and its tick calls UpdateConnectionDelayed 250 ms later.
    ''' </summary>
    Private WithEvents TmrUpdateConnection As DispatcherTimer
    Private WndPortScanner As WndPortScanner

    Private WithEvents _cTelnet As clsTelnet
    ''' <summary>
    ''' Created on first access. DisconnectNow disposes the client and sets the field to Nothing, so
    ''' the next telnet connect gets a fresh client whose events are hooked through WithEvents.
    ''' </summary>
    Private ReadOnly Property cTelnet As clsTelnet
        Get
            If _cTelnet Is Nothing Then _cTelnet = New clsTelnet
            Return _cTelnet
        End Get
    End Property



    ''' <summary>
    ''' A new BitmapImage is built on each read rather than cached.
    ''' </summary>
    Public ReadOnly Property Icon As ImageSource Implements ITerminalBase.Icon
        Get
            Return New System.Windows.Media.Imaging.BitmapImage(SELREREX.Web.WPF.modWeb.GetNavigationUri("/Images/Settings.png"))
        End Get
    End Property

    Public ReadOnly Property PublicToolbar As TabItem Implements ITerminalBase.PublicToolbar
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Grid As Grid Implements ITerminalBase.Grid
        Get
            Return GridMain
        End Get
    End Property
    Public ReadOnly Property PluginTitle As String Implements ITerminalBase.PluginTitle
        Get
            Return "Serial Comm Port"
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged for the plain CLR properties; the dependency properties notify
    ''' through WPF instead.
    ''' </summary>
    Private Sub RaisePropertyChanged(Text As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Text))
    End Sub

    Private _DisconnectOnPinChange As Boolean = False
    ''' <summary>
    ''' When true, a serial Break pin event or a telnet disconnect ends the connection and raises
    ''' ErrorMessage. It is persisted as "1" or "0".
    ''' </summary>
    Public Property DisconnectOnPinChange As Boolean
        Get
            Return _DisconnectOnPinChange
        End Get
        Set(value As Boolean)
            If _DisconnectOnPinChange = value Then Return
            _DisconnectOnPinChange = value
            RaisePropertyChanged("DisconnectOnPinChange")
        End Set
    End Property
    Private _StreamingAllowed As Boolean = True
    ''' <summary>
    ''' When false, the reader thread holds back incoming bytes while the driver buffer is at or
    ''' above MaxBuffer. It passes them on as one item once the pending count drops below that
    ''' limit.
    ''' </summary>
    Public Property StreamingAllowed As Boolean
        Get
            Return _StreamingAllowed
        End Get
        Set(value As Boolean)
            If _StreamingAllowed = value Then Return
            _StreamingAllowed = value
            RaisePropertyChanged("StreamingAllowed")
        End Set
    End Property


    ''' <summary>
    ''' Backed directly by the encoding selector, which turns bytes into text for telnet sends and
    ''' tags each queue item.
    ''' </summary>
    Public Property Encoding As System.Text.Encoding Implements ITerminalDsp.Encoding
        Get
            Return EncSelector1.CurrentEncoding
        End Get
        Set(value As System.Text.Encoding)
            EncSelector1.CurrentEncoding = value
        End Set
    End Property
    ''' <summary>
    ''' Tracks whether the port currently named in PortName still exists; set by the periodic
    ''' availability scan and by clsPortInfo availability events.
    ''' </summary>
    Public Property DeviceAvailable As Boolean
        Get
            Return GetValue(DeviceAvailableProperty)
        End Get
        Set(value As Boolean)
            SetValue(DeviceAvailableProperty, value)
        End Set
    End Property
    Public Shared ReadOnly DeviceAvailableProperty As DependencyProperty = _
        DependencyProperty.Register("DeviceAvailable", GetType(Boolean), GetType(ucDeviceComProperties), New FrameworkPropertyMetadata(False))

    Private _MinimumReadTimeoutMilliSeconds As Integer
    ''' <summary>
    ''' Poll interval for the reader thread. At 0 or below, the reader checks on every pass and
    ''' reads as soon as bytes were seen on the previous pass. Above 0, it also waits for the
    ''' pending byte count to stop changing.
    ''' </summary>
    Public Property MinimumReadTimeoutMilliSeconds As Integer
        Get
            Return _MinimumReadTimeoutMilliSeconds
        End Get
        Set(value As Integer)
            If _MinimumReadTimeoutMilliSeconds = value Then Return
            _MinimumReadTimeoutMilliSeconds = value
            RaisePropertyChanged("MinimumReadTimeoutMilliSeconds")
        End Set
    End Property
    Private _DelayForEachCharacterForSendDataMilliSeconds As Integer
    ''' <summary>
    ''' Pause inserted after each byte when writing; 0 sends each queued array in a single write.
    ''' </summary>
    Public Property DelayForEachCharacterForSendDataMilliSeconds As Integer
        Get
            Return _DelayForEachCharacterForSendDataMilliSeconds
        End Get
        Set(value As Integer)
            If _DelayForEachCharacterForSendDataMilliSeconds = value Then Return
            _DelayForEachCharacterForSendDataMilliSeconds = value
            RaisePropertyChanged("DelayForEachCharacterForSendDataMilliSeconds")
        End Set
    End Property

    Private WithEvents _DataItems As clsQueueItems
    ''' <summary>
    ''' Creates the queue on first use and sets its Owner to this control.
    ''' </summary>
    Private ReadOnly Property DataItemsInstance As clsQueueItems
        Get
            If _DataItems Is Nothing Then
                _DataItems = New clsQueueItems
                _DataItems.Owner = Me
            End If
            Return _DataItems
        End Get
    End Property
    ''' <summary>
    ''' The setter compares against the current instance, creating one first if none exists, and
    ''' stores a replacement as given. Owner is set only on queues the getter creates.
    ''' </summary>
    Public Property DataItems As clsQueueItems
        Get
            Return DataItemsInstance
        End Get
        Set(value As clsQueueItems)
            If DataItemsInstance Is value Then Return
            _DataItems = value
            RaisePropertyChanged("DataItems")
        End Set
    End Property

    ''' <summary>
    ''' Two-way link between the baud combo and the port: the change callback selects the matching
    ''' combo entry and sets _com.BaudRate.
    ''' </summary>
    Public Property BaudRate As Integer
        Get
            Return GetValue(BaudRateProperty)
        End Get
        Set(value As Integer)
            SetValue(BaudRateProperty, value)
        End Set
    End Property
    Public Shared ReadOnly BaudRateProperty As DependencyProperty = _
        DependencyProperty.Register("BaudRate", GetType(Integer), GetType(ucDeviceComProperties), New FrameworkPropertyMetadata(0, AddressOf OnBaudRateChanged))
    Private Shared Sub OnBaudRateChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim userControl As ucDeviceComProperties = DirectCast(d, ucDeviceComProperties)
        userControl.OnBaudRateChanged(CType(e.OldValue, Integer), userControl.BaudRate)
    End Sub
    ''' <summary>
    ''' Runs the combo update through Dispatcher.Invoke so it can be reached from worker threads.
    ''' Matching is by text, so 9600 selects the item "9600"; a rate not in the list leaves the
    ''' selection unchanged. Errors from the port, such as a rejected rate, are swallowed.
    ''' </summary>
    Protected Overridable Sub OnBaudRateChanged(oldBaudRate As Integer, newBaudRate As Integer)
        Try
            Me.Dispatcher.Invoke(Sub()
                                     For n = 0 To cmbBits.Items.Count - 1
                                         If cmbBits.Items(n) Is Nothing Then Continue For
                                         If cmbBits.Items(n).ToString = newBaudRate.ToString = False Then Continue For
                                         If n = cmbBits.SelectedIndex Then Continue For
                                         cmbBits.SelectedIndex = n
                                         Exit For
                                     Next
                                 End Sub)
        Catch ex As Exception

        End Try
        Try
            _com.BaudRate = newBaudRate
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Free-text label for the device behind the selected port. The default is "n/a", which
    ''' ConnectNow treats like an empty title.
    ''' </summary>
    Public Property DeviceTitle As String
        Get
            Return GetValue(DeviceTitleProperty)
        End Get
        Set(value As String)
            SetValue(DeviceTitleProperty, value)
        End Set
    End Property
    Public Shared ReadOnly DeviceTitleProperty As DependencyProperty = _
        DependencyProperty.Register("DeviceTitle", GetType(String), GetType(ucDeviceComProperties), New FrameworkPropertyMetadata("n/a", AddressOf OnDeviceTitleChanged))
    Private Shared Sub OnDeviceTitleChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim userControl As ucDeviceComProperties = DirectCast(d, ucDeviceComProperties)
        userControl.OnDeviceTitleChanged(CType(e.OldValue, String), userControl.DeviceTitle)
    End Sub
    ''' <summary>
    ''' Restarts a 500 ms timer on each change, so only the value after the last edit is stored:
    ''' three quick edits cause three restarts but one SetDeviceTitle call.
    ''' </summary>
    Protected Overridable Sub OnDeviceTitleChanged(oldDeviceTitle As String, newDeviceTitle As String)
        If TmrUpdateTitle Is Nothing Then
            TmrUpdateTitle = New DispatcherTimer
            TmrUpdateTitle.Interval = TimeSpan.FromMilliseconds(500)
        End If
        TmrUpdateTitle.Stop()
        TmrUpdateTitle.Start()
    End Sub


    ''' <summary>
    ''' Defaults to "-". ConnectNow copies _com.PortName here after opening, and the availability
    ''' scan compares each port info against it.
    ''' </summary>
    Public Property PortName As String
        Get
            Return GetValue(PortNameProperty)
        End Get
        Set(value As String)
            SetValue(PortNameProperty, value)
        End Set
    End Property
    Public Shared ReadOnly PortNameProperty As DependencyProperty = _
        DependencyProperty.Register("PortName", GetType(String), GetType(ucDeviceComProperties), New FrameworkPropertyMetadata("-", AddressOf OnPortNameChanged))
    Private Shared Sub OnPortNameChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim userControl As ucDeviceComProperties = DirectCast(d, ucDeviceComProperties)
        userControl.OnPortNameChanged(CType(e.OldValue, String), userControl.PortName)
    End Sub
    ''' <summary>
    ''' Mirrors OnBaudRateChanged for the port combo: it selects the clsPortInfo whose PortName
    ''' equals the new value, then renames _com. Renaming an open SerialPort throws, and that error
    ''' is swallowed.
    ''' </summary>
    Protected Overridable Sub OnPortNameChanged(oldPortName As String, newPortName As String)
        Try
            Me.Dispatcher.Invoke(Sub()
                                     For n = 0 To cmbPort.Items.Count - 1
                                         If cmbPort.Items(n) Is Nothing Then Continue For
                                         If DirectCast(cmbPort.Items(n), clsPortInfo).PortName = newPortName = False Then Continue For
                                         If n = cmbPort.SelectedIndex Then Continue For
                                         cmbPort.SelectedIndex = n
                                         Exit For
                                     Next
                                 End Sub)
        Catch ex As Exception

        End Try
        Try
            _com.PortName = newPortName
        Catch ex As Exception

        End Try
    End Sub

    Private _InCount As Integer
    ''' <summary>
    ''' Unlike OutCount, the setter raises both notifications even when the value is unchanged, so
    ''' InCountChanged fires on every serial reader poll while connected.
    ''' </summary>
    Public Property InCount As Integer
        Get
            Return (_InCount)
        End Get
        Set(value As Integer)
            _InCount = value
            RaisePropertyChanged("InCount")
            RaiseEvent InCountChanged(Me, _InCount)
        End Set
    End Property
    Private _OutCount As Integer
    ''' <summary>
    ''' Holds either the length of the last queued write (from WriteData) or the driver's
    ''' BytesToWrite (from SetBuffersCom), whichever wrote last.
    ''' </summary>
    Public Property OutCount As Integer
        Get
            Return _OutCount
        End Get
        Set(value As Integer)
            If _OutCount = value Then Return
            _OutCount = value
            RaisePropertyChanged("OutCount")
            RaiseEvent OutCountChanged(Me, _OutCount)
        End Set
    End Property


    ''' <summary>
    ''' Elapsed connection time, refreshed about once a second by BwUpdateStatusSlow and reset to
    ''' zero at each ConnectNow.
    ''' </summary>
    Public Property ConnectedTime As TimeSpan
        Get
            Return GetValue(ConnectedTimeProperty)
        End Get
        Set(value As TimeSpan)
            SetValue(ConnectedTimeProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ConnectedTimeProperty As DependencyProperty = _
        DependencyProperty.Register("ConnectedTime", GetType(TimeSpan), GetType(ucDeviceComProperties), New FrameworkPropertyMetadata(TimeSpan.FromMilliseconds(0)))

    ''' <summary>
    ''' Setting this starts the connect or disconnect chain through OnIsConnectedChanged. WPF calls
    ''' the callback only on a real change, so ConnectNow setting True again after a successful open
    ''' does not restart the chain.
    ''' </summary>
    Public Property IsConnected As Boolean
        Get
            Return GetValue(IsConnectedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsConnectedProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IsConnectedProperty As DependencyProperty = _
        DependencyProperty.Register("IsConnected", GetType(Boolean), GetType(ucDeviceComProperties), New FrameworkPropertyMetadata(False, AddressOf OnIsConnectedChanged))
    Private Shared Sub OnIsConnectedChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim userControl As ucDeviceComProperties = DirectCast(d, ucDeviceComProperties)
        userControl.OnIsConnectedChanged(CType(e.OldValue, Boolean), userControl.IsConnected)
    End Sub
    ''' <summary>
    ''' Copies the new value into _IsConnected first so background threads see it, then arms the 250
    ''' ms timer and raises ConnectionChanged. If an open fails, ConnectNow sets the property back
    ''' to False, which runs this again and leads to DisconnectNow.
    ''' </summary>
    Protected Overridable Sub OnIsConnectedChanged(oldIsConnected As Boolean, newIsConnected As Boolean)
        _IsConnected = newIsConnected
        TmrUpdateConnection.Start()
        RaiseEvent ConnectionChanged(Me, PortName, IsConnected)
    End Sub

    ''' <summary>
    ''' Stops itself so each property change causes exactly one run of UpdateConnectionDelayed.
    ''' </summary>
    Private Sub TmrUpdateConnection_Tick(sender As Object, e As EventArgs) Handles TmrUpdateConnection.Tick
        TmrUpdateConnection.Stop()
        UpdateConnectionDelayed()
    End Sub
    ''' <summary>
    ''' Applies a settings file to the controls and the port. A close of any open connection is
    ''' queued first, and the port or IP list is refreshed so saved entries can be matched. Each key
    ''' is applied only when ReadSingleValue returns true; missing keys keep the current value. The
    ''' combos are filled before SetPortProperties copies them into _com. A file that does not exist
    ''' returns silently without raising SettingsLoaded.
    ''' </summary>
    Public Sub LoadSetting(fi As System.IO.FileInfo) Implements ITerminalBase.LoadSetting
        fi.Refresh()
        If fi.Exists = False Then Return
        If IsConnected Then Disconnect()
        If chkTelnet.IsChecked Then
            RefreshTelnetIps()
        Else
            RefreshComPorts()
        End If
        Dim xml As New clsXmlBuilder
        xml.SaveModifyFlagAfterReadSingleValue = False
        Dim Value As String = ""
        Dim IsValueNotFound As Boolean = True
        ' Matches the saved hardware id first. A port whose DeviceUniqueId is "NOTHING" is
        ' selected, but the search continues, so a later port with a real id wins. If none matches
        ' with a real id, the saved PortName decides.
        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "UniqueId", Value, "") Then
            For n = 0 To cmbPort.Items.Count - 1
                If cmbPort.Items(n) Is Nothing Then Continue For
                Dim Info As clsPortInfo = cmbPort.Items(n)
                If Info.DeviceUniqueIdByteString = Value Then
                    cmbPort.SelectedIndex = n
                    If Info.DeviceUniqueId <> "NOTHING" Then
                        IsValueNotFound = False
                        Exit For
                    End If
                End If
            Next
        End If
        If IsValueNotFound Then
            If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "PortName", Value, "") Then
                For n = 0 To cmbPort.Items.Count - 1
                    If cmbPort.Items(n) Is Nothing Then Continue For
                    If DirectCast(cmbPort.Items(n), clsPortInfo).PortName = Value = False Then Continue For
                    If n = cmbPort.SelectedIndex Then Continue For
                    cmbPort.SelectedIndex = n
                    Exit For
                Next
            End If
        End If
        ' SelectedItem is set to the stored string, so it takes effect only when it equals a combo
        ' entry exactly, e.g. "115200", or "2) Odd" for parity, as SaveSetting writes them.
        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "BaudRate", Value, "") Then
            cmbBits.SelectedItem = Value
        End If
        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "DataBits", Value, "") Then
            cmbDataBits.SelectedItem = Value
        End If
        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "FlowControl", Value, "") Then
            cmbFlowControl.SelectedItem = Value
        End If
        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "Parity", Value, "") Then
            cmbParity.SelectedItem = Value
        End If
        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "StopBits", Value, "") Then
            cmbStopBits.SelectedItem = Value
        End If
        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "DeviceTitle", Value, "") Then
            DeviceTitle = Value
        End If

        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "MinimumReadTimeoutMilliSeconds", Value, "") Then
            ' CInt throws on non-numeric text. The exception skips the remaining keys and
            ' propagates to the caller; LoadAutoDetectionFile catches and logs it.
            MinimumReadTimeoutMilliSeconds = CInt(Value)
        End If
        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "DelayForEachCharacterForSendDataMilliSeconds", Value, "") Then
            DelayForEachCharacterForSendDataMilliSeconds = CInt(Value)
        End If
        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "EncodingCodePage", Value, "") Then
            EncSelector1.SetEncoding(CInt(Value))
        End If
        ' Boolean keys are stored as "1" or "0"; any other text counts as false.
        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "DisconnectOnPinChange", Value, "0") Then
            If Value = "1" Then
                DisconnectOnPinChange = True
            Else
                DisconnectOnPinChange = False
            End If
        End If
        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "StreamingAllowed", Value, "0") Then
            If Value = "1" Then
                StreamingAllowed = True
            Else
                StreamingAllowed = False
            End If
        End If
        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "TelnetActive", Value, "0") Then
            If Value = "1" Then
                chkTelnet.IsChecked = True
            Else
                chkTelnet.IsChecked = False
            End If
        End If
        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "TelnetIp", Value, "") Then
            cmbTelnetIp.Text = Value
        End If
        If xml.ReadSingleValue(fi.FullName, "Settings", "SerialPort", "TelnetPort", Value, "") Then
            cmbTelnetPort.Text = Value
        End If
        SetPortProperties()

        ' Called with Nothing arguments so the check-box handler resyncs _IsTelnetMode and field
        ' visibility after TelnetActive was applied.
        chkTelnet_Checked(Nothing, Nothing)

        RaiseEvent SettingsLoaded(Me, fi)
    End Sub
    ''' <summary>
    ''' Writes the current settings to a per-device file named after the selected port's
    ''' ContainerID. The id is passed through TrimToChars with letters, digits, '-' and '_' before
    ''' it becomes part of the file name. Any failure, including no selection or no ContainerID
    ''' entry, is ignored.
    ''' </summary>
    Public Sub SaveAutoDetectionFile()
        Try
            Dim ItemId As String = ""
            ItemId = DirectCast(cmbPort.SelectedItem, clsPortInfo).Details("ContainerID").ToString
            ItemId = SELREREX.String.modString.TrimToChars(ItemId, "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-_".ToCharArray)
            Dim fi As New System.IO.FileInfo(SELREREX.SystemMain.modSystem.AppPath & "settings\item_" & ItemId & ".xml")
            SaveSetting(fi)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Loads the per-device file for the selected port, falling back to settings\item_.xml when no
    ''' device file exists. Problems are written to the application log instead of being thrown.
    ''' </summary>
    Public Function LoadAutoDetectionFile() As Boolean
        Try
            Dim ItemId As String = ""
            If cmbPort.SelectedItem IsNot Nothing Then
                ItemId = DirectCast(cmbPort.SelectedItem, clsPortInfo).Details("ContainerID").ToString
                ItemId = SELREREX.String.modString.TrimToChars(ItemId, "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-_".ToCharArray)
                Dim fi As New System.IO.FileInfo(SELREREX.SystemMain.modSystem.AppPath & "settings\item_" & ItemId & ".xml")
                If fi.Exists = False Then fi = New System.IO.FileInfo(SELREREX.SystemMain.modSystem.AppPath & "settings\item_.xml")
                LoadSetting(fi)
            Else
                TBHApplication.Log.Text = "LoadAutoDetectionFile: No item selected"
            End If
        Catch ex As Exception
            TBHApplication.Log.Text = "LoadAutoDetectionFile:" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Saves to default.xml under the application folder, or under the documents folder when the
    ''' first location is not writable, then also writes the per-device file. Errors are shown in a
    ''' message box.
    ''' </summary>
    Public Sub SaveSettings()
        Try
            Dim fi As New System.IO.FileInfo(SELREREX.SystemMain.modSystem.AppPath & "settings\default.xml")
            If SELREREX.SystemMain.modSystem.TestWritePermissionOk(fi) = False Then
                fi = New System.IO.FileInfo(SELREREX.SystemMain.modSystem.DocumentPath & "settings\default.xml")
            End If
            SELREREX.FileSystem.modFileSystem.CreateDirectories(fi.Directory)
            SaveSetting(fi)
            SaveAutoDetectionFile()
        Catch ex As Exception
            MessageBox.Show("#Error [9182]: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes each setting into the same file with one xml.Modify call per key. Without a selected
    ''' port, nothing is written and SettingsSaved is not raised, though the directory is still
    ''' created. Combos are saved as their displayed text, which LoadSetting matches back.
    ''' </summary>
    Public Sub SaveSetting(fi As System.IO.FileInfo) Implements ITerminalBase.SaveSetting
        SELREREX.FileSystem.modFileSystem.CreateDirectories(fi.Directory)
        Dim xml As New clsXmlBuilder
        Dim Value As String = ""
        If cmbPort.SelectedItem Is Nothing Then Return
        xml.Modify(fi.FullName, "Settings", "SerialPort", "PortName", DirectCast(cmbPort.SelectedItem, clsPortInfo).PortName)
        xml.Modify(fi.FullName, "Settings", "SerialPort", "UniqueId", DirectCast(cmbPort.SelectedItem, clsPortInfo).DeviceUniqueIdByteString)
        xml.Modify(fi.FullName, "Settings", "SerialPort", "PortTitle", DirectCast(cmbPort.SelectedItem, clsPortInfo).PortTitle)
        xml.Modify(fi.FullName, "Settings", "SerialPort", "BaudRate", CStr(cmbBits.SelectedItem))
        xml.Modify(fi.FullName, "Settings", "SerialPort", "DataBits", CStr(cmbDataBits.SelectedItem))
        xml.Modify(fi.FullName, "Settings", "SerialPort", "FlowControl", CStr(cmbFlowControl.SelectedItem))
        xml.Modify(fi.FullName, "Settings", "SerialPort", "Parity", CStr(cmbParity.SelectedItem))
        xml.Modify(fi.FullName, "Settings", "SerialPort", "StopBits", CStr(cmbStopBits.SelectedItem))
        xml.Modify(fi.FullName, "Settings", "SerialPort", "DeviceTitle", DeviceTitle)
        xml.Modify(fi.FullName, "Settings", "SerialPort", "MinimumReadTimeoutMilliSeconds", CStr(MinimumReadTimeoutMilliSeconds))
        xml.Modify(fi.FullName, "Settings", "SerialPort", "DelayForEachCharacterForSendDataMilliSeconds", CStr(DelayForEachCharacterForSendDataMilliSeconds))
        xml.Modify(fi.FullName, "Settings", "SerialPort", "EncodingCodePage", EncSelector1.CurrentEncoding.CodePage.ToString)

        If chkTelnet.IsChecked Then Value = "1" Else Value = "0"
        xml.Modify(fi.FullName, "Settings", "SerialPort", "TelnetActive", Value)
        xml.Modify(fi.FullName, "Settings", "SerialPort", "TelnetIp", cmbTelnetIp.Text)
        xml.Modify(fi.FullName, "Settings", "SerialPort", "TelnetPort", cmbTelnetPort.Text)
        If DisconnectOnPinChange Then Value = "1" Else Value = "0"
        xml.Modify(fi.FullName, "Settings", "SerialPort", "DisconnectOnPinChange", Value)
        If StreamingAllowed Then Value = "1" Else Value = "0"
        xml.Modify(fi.FullName, "Settings", "SerialPort", "StreamingAllowed", Value)
        RaiseEvent SettingsSaved(Me, fi)
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Init uses the named controls, so it must follow InitializeComponent.
        Init()
    End Sub
#Region "Common stuff"
    ''' <summary>
    ''' Returns the last index whose PortName matches, or -1 when none does. Every item must be a
    ''' clsPortInfo, or the cast throws.
    ''' </summary>
    Private Function GetListPortIndex(ByVal PortName As String) As Integer
        Dim Index As Integer = -1
        For n As Integer = 0 To cmbPort.Items.Count - 1
            Dim item As clsPortInfo = DirectCast(cmbPort.Items(n), clsPortInfo)
            If item.PortName = PortName Then Index = n
        Next
        Return Index
    End Function
    ''' <summary>
    ''' Marks the IP box orange while a background thread collects the local IPv4 addresses;
    ''' RefreshTelnetIpsAsync restores the colour.
    ''' </summary>
    Private Sub RefreshTelnetIps()
        cmbTelnetIp.Background = Brushes.Orange
        Dim Th As New Thread(AddressOf RefreshTelnetIpsAsync)
        Th.IsBackground = True
        Th.Priority = ThreadPriority.BelowNormal
        Th.Start()
    End Sub
    ''' <summary>
    ''' Collects addresses off the UI thread, then rebuilds the items on the dispatcher. The text
    ''' typed before is saved and written back after the items are replaced, and the port box's
    ''' background is copied to restore the normal look.
    ''' </summary>
    Private Sub RefreshTelnetIpsAsync()
        Dim lIps As New List(Of String)
        For Each Ip In SELREREX.Web.modWeb.GetConnectedIpsV4
            lIps.Add(Ip)
        Next
        cmbTelnetIp.Dispatcher.BeginInvoke(Sub()
                                               Dim LastText As String = cmbTelnetIp.Text
                                               cmbTelnetIp.Items.Clear()
                                               For Each Ip In lIps
                                                   cmbTelnetIp.Items.Add(Ip)
                                               Next
                                               cmbTelnetIp.Text = LastText
                                               cmbTelnetIp.Background = cmbTelnetPort.Background
                                           End Sub)
    End Sub
    ''' <summary>
    ''' Brings LPorts in line with the system's serial port names, reusing the existing clsPortInfo
    ''' objects for ports that still exist. The refresh button is disabled during the work, and the
    ''' periodic availability scan is started if it is not already running.
    ''' </summary>
    Private Sub RefreshComPorts()
        btnRefreshPorts.IsEnabled = False
        Dim SelectedInfo As clsPortInfo = Nothing
        Dim Info As clsPortInfo
        'Save existing selection
        Dim lPortNames As New List(Of String)
        lPortNames.AddRange(My.Computer.Ports.SerialPortNames)
        Try
            If cmbPort.SelectedItem IsNot Nothing Then
                SelectedInfo = cmbPort.SelectedItem
            End If
            'Check old entries and if not available then remove them
            Dim n As Integer = 0
            ' Removing at n shifts the next entry into slot n, so n is stepped back before the
            ' increment to check that entry too.
            Do Until n > LPorts.Count - 1
                Info = LPorts(n)
                If lPortNames.Contains(Info.PortName) = False Then
                    'Port not available any longer
                    RemoveHandler Info.DeviceAvailable, AddressOf Info_DeviceAvailable
                    RemoveHandler Info.TitleFound, AddressOf Info_DeviceTitleFound
                    LPorts.Remove(Info)
                    n -= 1
                End If
                n += 1
            Loop
            'Add new entries
            For Each PortName As String In lPortNames
                Dim Found As Boolean = False
                For Each Info In LPorts
                    If Info.PortName = PortName Then Found = True
                Next
                If Found = False Then
                    ' Only newly seen ports get their availability and title handlers attached, so
                    ' no port info is subscribed twice.
                    LPorts.Add(New clsPortInfo(PortName))
                    Info = LPorts(LPorts.Count - 1)
                    AddHandler Info.DeviceAvailable, AddressOf Info_DeviceAvailable
                    AddHandler Info.TitleFound, AddressOf Info_DeviceTitleFound
                End If
            Next
            ' Sort not free ports to the end
            LPorts = LPorts.OrderBy(Function(lP) lP.PortName).OrderByDescending(Function(lP) lP.PortIsFree).ToList

            'Binden versuchen
            If cmbPort.ItemsSource Is LPorts = False Then
                ' The list has just been replaced by a sorted copy: it is ordered by PortName,
                ' then stably by PortIsFree descending. Free ports therefore come first, each
                ' group in string order, so COM10 precedes COM2. The new list is bound only when
                ' running on the UI thread.
                If cmbPort.CheckAccess Then
                    cmbPort.ItemsSource = LPorts
                End If
            End If
            ' Refresh makes the combo re-read the list. The earlier selection is restored by
            ' reference, which works because surviving port infos are the same objects.
            cmbPort.Items.Refresh()
            If cmbPort.Items.Contains(SelectedInfo) Then
                cmbPort.SelectedItem = SelectedInfo
            End If
        Catch ex As Exception

        End Try
        If BwUpdatePortAvailable Is Nothing Then BwUpdatePortAvailable = New BackgroundWorker
        If BwUpdatePortAvailable.IsBusy = False Then BwUpdatePortAvailable.RunWorkerAsync()
        btnRefreshPorts.IsEnabled = True

    End Sub
    ''' <summary>
    ''' Only events from the port currently named in PortName change DeviceAvailable.
    ''' </summary>
    Private Sub Info_DeviceAvailable(ByVal Sender As clsPortInfo, ByVal value As Boolean)
        If Sender.PortName = PortName Then DeviceAvailable = value
    End Sub

    ''' <summary>
    ''' Updates the combo through the dispatcher, and only if the reporting port is still the
    ''' selected one when the update runs.
    ''' </summary>
    Private Sub Info_DeviceTitleFound(ByVal Sender As clsPortInfo, ByVal DeviceTitle As String, ByVal SettingsPath As String)
        cmbPort.Dispatcher.BeginInvoke(Sub()
                                           If cmbPort.SelectedItem Is Sender Then
                                               cmbDeviceTitles.Text = DeviceTitle
                                           End If
                                       End Sub)

    End Sub
    ''' <summary>
    ''' After refreshing, opens the relevant drop-down so the user can pick from the new list. The
    ''' serial list is refreshed synchronously, while the IP list is filled later by its thread.
    ''' </summary>
    Private Sub btnRefreshPorts_Click(sender As Object, e As Windows.RoutedEventArgs)
        If chkTelnet.IsChecked Then
            RefreshTelnetIps()
        Else
            RefreshComPorts()
        End If
        If chkTelnet.IsChecked = False Then cmbPort.IsDropDownOpen = True Else cmbTelnetIp.IsDropDownOpen = True
    End Sub
    ''' <summary>
    ''' Estimates the time for one character on the wire. At 9600 baud, 8 data bits and StopBits.One
    ''' (value 1): 1000/9600 ≈ 0.104 ms per bit × 11 bits (8 + 1 + 1 start + 1 parity) ≈ 1.146 ms.
    ''' Adding 0.1 gives 1.246, which the Integer return rounds to 1. A baud rate below 1 is treated
    ''' as 1000, and a parity bit is always counted.
    ''' </summary>
    Private Function CalculateDelayForReadOut() As Integer
        Dim _StartBit As Integer = 1
        Dim _parityBit As Integer = 1
        Dim _BaudRate As Integer = BaudRate
        If _BaudRate < 1 Then _BaudRate = 1000
        Dim MillisecForBit As Double = (1 / _BaudRate) * 1000
        Dim BitsForChar As Integer = _com.DataBits + _com.StopBits + _StartBit + _parityBit
        Dim MillisecForOneChar As Double = MillisecForBit * BitsForChar
        Return MillisecForOneChar + 0.1
    End Function


#End Region

#Region "API to dlgDevice"
    ''' <summary>
    ''' Drops pending serial writes and every queued item.
    ''' </summary>
    Public Sub Clear() Implements ITerminalDsp.Clear
        Try
            LWriteData.Clear()
            DataItems.Clear()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Only flips IsConnected on the dispatcher; the actual connect follows through the property
    ''' callback and TmrUpdateConnection.
    ''' </summary>
    Public Sub Connect()
        'It is important that the user interface gets processed before a possible synchronous thread is called! {so the user will see the correct icons / control availability}
        Me.Dispatcher.BeginInvoke(Sub()
                                      IsConnected = True
                                  End Sub)
        'Use the above instead of:  UpdateConnectionDelayed()
        '=>> because of issues when loading a session with a connection. When connecting at the startup so BaudRate is not set yet => the threads get the wrong baudrate => after reading session configurations is in sync again but the user interface was not updated
    End Sub
    ''' <summary>
    ''' Resets the counter field without raising InCountChanged, empties both queues and starts
    ''' ConnectNow on a low-priority background thread. ConnectNow then hops back to the UI thread.
    ''' </summary>
    Public Sub ConnectWithAsync()
        RaiseEvent Processing(Me, "Preparing connect", Nothing)

        _InCount = 0
        Clear()
        DataItems.Clear()

        Dim tsTh As New ThreadStart(AddressOf ConnectNow)
        Dim Th As New Thread(tsTh)
        Th.IsBackground = True
        Th.Priority = ThreadPriority.Lowest
        Th.Name = "ucDeviceComPropertiesConnect"
        Th.Start()
    End Sub
    ''' <summary>
    ''' Runs from TmrUpdateConnection's tick on the UI thread and picks the path from the current
    ''' IsConnected value.
    ''' </summary>
    Private Sub UpdateConnectionDelayed() 'Must be as delayed! Used by dlgMain:: to decouple the interface message from the time consuming code that is running on an extra thread!
        If IsConnected = True Then
            Me.ConnectWithAsync()
        Else
            DisconnectNow()
        End If
    End Sub
    ''' <summary>
    ''' Returns the detail dictionary of the selected port, or Nothing when no port is selected or
    ''' reading the details fails.
    ''' </summary>
    Public Function ExtendedDetails() As Dictionary(Of String, Object)
        Try
            Dim piSelected As clsPortInfo = cmbPort.SelectedItem
            Return piSelected.Details
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads everything the driver holds in one call. Returns Nothing in telnet mode, when the port
    ''' is closed, or when no bytes are waiting; telnet input arrives through _cTelnet_DataAvailable
    ''' instead.
    ''' </summary>
    Private Function ReadData() As Byte()
        Dim buf As Byte() = Nothing
        If _IsTelnetMode = False Then
            If _com.IsOpen Then
                If _com.BytesToRead > 0 Then
                    ReDim buf(_com.BytesToRead - 1)
                    _com.Read(buf, 0, buf.Length)
                End If
            End If
        End If
        Return buf
    End Function
    ''' <summary>
    ''' Telnet data is decoded with the current encoding and sent at once. Serial data is cloned
    ''' into LWriteData, so later changes to the caller's array do not affect it, and a writer
    ''' thread is started if none is running. On the serial path, empty or Nothing arrays and a
    ''' closed port are ignored.
    ''' </summary>
    Private Sub WriteData(value As Byte())
        If _IsTelnetMode Then
            Dim ssValue As String = EncSelector1.CurrentEncoding.GetString(value)
            cTelnet.Send(ssValue, False)
        Else
            If _com.IsOpen = False Then Return
            If value Is Nothing OrElse value.Length = 0 Then Return
            SyncLock WriteSync
                LWriteData.Add(value.Clone)
            End SyncLock
            OutCount = value.Length
            If WriteThread Is Nothing OrElse WriteThread.IsAlive = False Then
                Dim tsTh As New ThreadStart(AddressOf WriterThreadProcess)
                WriteThread = New Thread(tsTh)
                ' A foreground thread, so the process keeps running until this thread has drained
                ' the queue.
                WriteThread.IsBackground = False
                WriteThread.Name = "WriteDataThread"
                WriteThread.Priority = ThreadPriority.Normal
                WriteThread.Start()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Counterpart of Connect: sets IsConnected to False on the dispatcher and lets the timer run
    ''' DisconnectNow.
    ''' </summary>
    Public Sub Disconnect()
        Me.Dispatcher.BeginInvoke(Sub()
                                      IsConnected = False
                                  End Sub)
        'Use the above instead of:  UpdateConnectionDelayed()
        '=>> because of issues when loading a session with a connection. When disconnecting at the startup so BaudRate is not set yet => the threads get the wrong baudrate => after reading session configurations is in sync again but the user interface was not updated
    End Sub
    ''' <summary>
    ''' Closes the port, sets IsConnected from the port's real state, and disconnects, disposes and
    ''' drops the telnet client so the next telnet connect builds a new one. When called off the UI
    ''' thread, it queues Disconnect instead and returns.
    ''' </summary>
    Public Sub DisconnectNow()
        RaiseEvent Processing(Me, "Preparing disconnect", Nothing)

        If Me.Dispatcher.CheckAccess = False Then
            Dim d As New NoArgDelegate(AddressOf Disconnect)
            Me.Dispatcher.BeginInvoke(d)
            Return
        End If


        If _com IsNot Nothing AndAlso _com.IsOpen Then _com.Close()
        If _com IsNot Nothing Then
            IsConnected = _com.IsOpen
        Else
            IsConnected = False
        End If
        If _cTelnet IsNot Nothing Then
            _cTelnet.Disconnect()
            _cTelnet.Dispose()
            _cTelnet = Nothing
        End If
        RaiseEvent Processing(Me, "Disconnected", Nothing)
    End Sub
    Private Delegate Sub NoArgDelegate()
    ''' <summary>
    ''' Does the connect on the UI thread, re-invoking itself synchronously when called from
    ''' ConnectWithAsync's worker. Counters, the write queue and the connection clock are reset
    ''' first. For serial, the selected settings are applied and the port is opened after a 100 ms
    ''' pause; on failure, a background search for a blocking process starts. For telnet, host and
    ''' port are parsed from the two boxes and the client connects on its own thread.
    ''' </summary>
    Public Sub ConnectNow()
        RaiseEvent Processing(Me, "Connect", Nothing)


        If Me.Dispatcher.CheckAccess = False Then
            Dim d As New NoArgDelegate(AddressOf ConnectNow)
            Me.Dispatcher.Invoke(d)
            Return
        End If

        If DesignerProperties.GetIsInDesignMode(Me) Then Return
        ConnectedTime = TimeSpan.FromMilliseconds(0)
        _StartConnection = Date.Now
        InCount = 0
        OutCount = 0
        LWriteData.Clear()
        Dim X As Exception
        If chkTelnet.IsChecked = False Then
            'Serial
            _IsTelnetMode = False
            If _com IsNot Nothing Then
                If _com.IsOpen = False Then
                    SetPortProperties()
                    'Try to connect so the device is locked => prevents connection from other apps
                    Try
                        System.Threading.Thread.Sleep(100)
                        _com.Open()
                    Catch ex As Exception
                        X = ex
                        RaiseEvent Processing(Me, "Connect (locker catch)", Nothing)
                        FindAndShowBlockingProcess(X)
                    End Try
                End If
            End If
            PortName = _com.PortName
            BaudRate = _com.BaudRate
            If _com IsNot Nothing Then
                IsConnected = _com.IsOpen
            Else
                IsConnected = False
            End If
        Else
            'Telnet
            _IsTelnetMode = True
            If cmbTelnetPort.Text.Contains(":") Then
                cmbTelnetIp.Text = cmbTelnetPort.Text.Split(":")(0)
                cmbTelnetPort.Text = cmbTelnetPort.Text.Split(":")(1)
            End If
            If cmbTelnetIp.Text.Contains(":") Then
                cmbTelnetPort.Text = cmbTelnetIp.Text.Split(":")(1)
                cmbTelnetIp.Text = cmbTelnetIp.Text.Split(":")(0)
            End If

            Try
                Dim Ip As String = cmbTelnetIp.Text
                ' A comma-separated list keeps only its first entry. The port text goes through
                ' myVal before CInt, and any parse failure skips the connect silently.
                If Ip.Contains(",") Then Ip = Ip.Split(",")(0)
                Dim Port As Integer = CInt(SELREREX.Math.modMath.myVal(cmbTelnetPort.Text, True))
                Dim oArg As New TelnetArgs With {.Ip = Ip, .Port = Port, .Instance = cTelnet}
                Dim Th As New System.Threading.Thread(AddressOf ConnectTelnetThread)
                Th.IsBackground = True
                Th.Priority = ThreadPriority.BelowNormal
                Th.Start(oArg)
            Catch ex As Exception
            End Try
        End If
        ' Resyncs _IsTelnetMode with the check box. The update is queued on the dispatcher, so it
        ' applies after this method returns.
        chkTelnet_Checked(Nothing, Nothing)

        _DelayForReceiveCheckMilliSeconds = CalculateDelayForReadOut()

        If BwUpdateStatusSlow.IsBusy = False Then BwUpdateStatusSlow.RunWorkerAsync()
        ' "n/a" is the property's default, so it counts as no title and is replaced by the title
        ' known for the selected port.
        If String.IsNullOrEmpty(DeviceTitle) OrElse DeviceTitle = "n/a" Then
            If cmbPort.SelectedItem IsNot Nothing Then
                DeviceTitle = DirectCast(cmbPort.SelectedItem, clsPortInfo).DeviceTitle
            End If
        End If
        ' The reader exits on its own once _IsConnected is false, so a new thread is created only
        ' after the previous one has ended; a thread that is still alive serves the reconnect.
        If ThUpdateState Is Nothing OrElse ThUpdateState.IsAlive = False Then
            Dim ts As New ThreadStart(AddressOf ReaderThreadProcess)
            ThUpdateState = New System.Threading.Thread(ts)
            ThUpdateState.Priority = ThreadPriority.BelowNormal
            ThUpdateState.IsBackground = True
            ThUpdateState.Name = "ThUpdateState_" & PortName
            ThUpdateState.Start()
        End If
        RaiseEvent Processing(Me, "Connect (reading properties)", Nothing)
        ' Reads the port's effective settings back into the combos after connecting, so they show
        ' what was actually applied.
        GetPortProperties()
        If chkTelnet.IsChecked = False Then
            Try
                RaiseEvent Processing(Me, "Connected " & _com.PortName, Nothing)
            Catch ex As Exception
                RaiseEvent Processing(Me, "Connected ?", Nothing)
            End Try
        Else
            Try
                RaiseEvent Processing(Me, "Connected " & cTelnet.Hostname & ":" & cTelnet.Port, Nothing)
            Catch ex As Exception
                RaiseEvent Processing(Me, "Connected ?", Nothing)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Runs on its own thread: Connect, then Receive, which feeds the DataAvailable events. Errors
    ''' end the thread silently.
    ''' </summary>
    Private Sub ConnectTelnetThread(obj As Object)
        Try
            Dim oArg As TelnetArgs = DirectCast(obj, TelnetArgs)
            oArg.Instance.Connect(oArg.Ip, oArg.Port)
            oArg.Instance.Receive()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Moves the process scan off the UI thread. The original open error becomes the InnerException
    ''' of the reported exception.
    ''' </summary>
    Private Sub FindAndShowBlockingProcess(ex As Exception)
        Dim ts As New ParameterizedThreadStart(AddressOf FindAndShowBlockingProcessInThread)
        Dim Th As New Thread(ts)
        Th.IsBackground = True
        Th.Priority = ThreadPriority.Lowest
        Th.Start(ex)
    End Sub
    Private Sub FindAndShowBlockingProcessInThread(obj As Object)
        ' Does nothing unless CheckAutoStartFiles is true. ErrorMessage is raised on the
        ' dispatcher.
        If TBHApplication.CheckAutoStartFiles = False Then Return
        Dim MyException As New Exception("Connection failed! " & vbNewLine &
                                         FindBlockingProcess(), DirectCast(obj, Exception))
        Me.Dispatcher.BeginInvoke(Sub()
                                      RaiseEvent ErrorMessage(Me, MyException)
                                  End Sub)


    End Sub
    ''' <summary>
    ''' Builds one line per process that looks like a terminal or port tool by name or window title.
    ''' It excludes explorer.exe, this process, and processes without a main window or module.
    ''' Titles longer than 20 characters are cut to 17 plus "...", giving 20. Processes that refuse
    ''' inspection are logged and skipped, and an empty result means no candidate was found.
    ''' </summary>
    Private Function FindBlockingProcess() As String
        Dim Caption As String = ""
        Dim IsPossibleProcess As Boolean
        For Each pi In Process.GetProcesses
            IsPossibleProcess = False
            Try
                If pi.ProcessName.ToLower.Contains("terminal") Then IsPossibleProcess = True
                If pi.MainWindowTitle.ToLower.Contains("terminal") Then IsPossibleProcess = True
                If pi.ProcessName.ToLower.Contains("port") Then IsPossibleProcess = True
                If pi.MainWindowTitle.ToLower.Contains("port") Then IsPossibleProcess = True
                If pi.ProcessName.ToLower.Contains("explorer.exe") Then IsPossibleProcess = False
                If pi Is Process.GetCurrentProcess Then IsPossibleProcess = False 'not itself
                If pi.MainWindowHandle = IntPtr.Zero Then IsPossibleProcess = False
                If pi.MainModule Is Nothing Then IsPossibleProcess = False
            Catch ex As Exception
                TBHApplication.Log.Text = "FindingBlockingProcess:" & ex.Message
                IsPossibleProcess = False
            End Try
            If IsPossibleProcess Then
                Dim ProcessDetail As String = pi.MainWindowTitle
                If ProcessDetail.Length > 20 Then ProcessDetail = ProcessDetail.Substring(0, 17) & "..."
                Caption &= "Perhaps the following process locks the port: " & ProcessDetail & " (" & New IO.FileInfo(pi.MainModule.FileName).Name & ")" & vbNewLine
            End If
        Next
        Return Caption
    End Function
    ''' <summary>
    ''' Drains LWriteData one array at a time, taking each under WriteSync but writing outside the
    ''' lock so WriteData can keep queuing. The thread ends when it finds the queue empty. With a
    ''' per-character delay, each byte is written alone and followed by a sleep, so 3 bytes at 10 ms
    ''' take at least 30 ms.
    ''' </summary>
    Private Sub WriterThreadProcess()
        Dim stopThread As Boolean = False
        Dim Current As Byte() = Nothing
        Do
            If stopThread Then Exit Do
            SyncLock WriteSync
                If LWriteData.Count = 0 Then
                    stopThread = True
                End If
                If stopThread = False Then
                    Current = LWriteData.Item(0)
                    LWriteData.RemoveAt(0)
                Else
                    Current = Nothing

                End If
            End SyncLock
            If Current Is Nothing = False Then
                ' A delay of 0 or less writes the whole array in one call.
                If _DelayForEachCharacterForSendDataMilliSeconds > 0 = False Then
                    'The writing speed is no issue = no delay
                    Try
                        If _IsTelnetMode Then
                            ' When the link is down, the dequeued array is discarded and the loop
                            ' moves on to the next one.
                            If cTelnet.Connected = False Then Continue Do
                            Dim ssValue As String = EncSelector1.CurrentEncoding.GetString(Current)
                            cTelnet.Send(ssValue, False)
                        Else
                            If _com.IsOpen = False Then Continue Do
                            _com.Write(Current, 0, Current.Length)
                        End If
                    Catch ex As Exception
                        ' The link closed or the write timed out: this array is skipped.
                    End Try
                Else
                    'Devices can produce errors when the speed is faster than expected and reads more than one char per time => Add delay for each character for send data
                    For n = 0 To Current.Length - 1
                        If _IsTelnetMode Then
                            If cTelnet.Connected Then
                                Dim cOnce(0) As Byte
                                cOnce(0) = Current(n)
                                Try
                                    cTelnet.Send(EncSelector1.CurrentEncoding.GetString(cOnce), False) 'Do NOT add the optional #10 char
                                Catch ex As Exception
                                    ' A failed or closed link abandons the rest of this array; the
                                    ' outer loop then continues with the next queued one.
                                    Exit For
                                End Try
                            Else
                                Exit For
                            End If
                        Else
                            If _com.IsOpen Then
                                Dim cOnce(0) As Byte
                                cOnce(0) = Current(n)
                                Try
                                    _com.Write(cOnce, 0, 1)
                                Catch ex As Exception
                                    Exit For
                                End Try
                            Else
                                Exit For
                            End If
                        End If
                        Thread.Sleep(_DelayForEachCharacterForSendDataMilliSeconds)
                    Next
                End If
            End If
        Loop
    End Sub

    ' IDisposable
    Private disposedValue As Boolean

    ''' <summary>
    ''' Disposal only queues a disconnect on the dispatcher. disposedValue is set either way, so
    ''' later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Disconnect()
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Events of this UserControl"

    Private Sub ucDeviceComProperties_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded can fire again when the control re-enters the visual tree, and RunWorkerAsync
        ' throws on a busy worker, hence the IsBusy check.
        If BWStart.IsBusy = False Then BWStart.RunWorkerAsync()
    End Sub
    Private Sub BWStart_DoWork(sender As Object, e As DoWorkEventArgs) Handles BWStart.DoWork
        Thread.Sleep(150)


    End Sub

    Private Sub BWStart_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BWStart.RunWorkerCompleted
        'load settings
        LoadAutoDetectionFile()
    End Sub
    ''' <summary>
    ''' Refreshes the port list, then copies the live _com settings into the combos. Handshake,
    ''' Parity and StopBits are used as combo indexes, so the lists filled in Init must keep the
    ''' enum order.
    ''' </summary>
    Public Sub GetPortProperties()
        RefreshComPorts()
        If _com Is Nothing Then Return
        cmbPort.SelectedItem = LPorts.FirstOrDefault(Function(p) p.PortName = _com.PortName)
        cmbBits.SelectedItem = _com.BaudRate.ToString
        cmbDataBits.SelectedItem = _com.DataBits.ToString
        cmbFlowControl.SelectedIndex = _com.Handshake
        cmbParity.SelectedIndex = _com.Parity
        cmbStopBits.SelectedIndex = _com.StopBits
    End Sub
    ''' <summary>
    ''' Copies the combo selections into _com, closing the port first and reopening it only if it
    ''' was open. Handshake, Parity and StopBits come from the combo index; for example, index 2 in
    ''' the parity list, "3) Even", is Parity.Even. Any rejected value ends in the catch and is
    ''' reported through ErrorMessage. Properties set before the failure keep their new values.
    ''' </summary>
    Public Sub SetPortProperties()
        Try
            If Me.cmbPort.SelectedItem Is Nothing Then Return
            Dim WasOpen As Boolean = False
            RaiseEvent Processing(Me, "Connect (set port properties)", _com)

            If _com IsNot Nothing AndAlso _com.IsOpen Then
                WasOpen = True
                _com.Close()
            End If
            _com.PortName = DirectCast(cmbPort.SelectedItem, clsPortInfo).PortName
            _com.BaudRate = Convert.ToInt32(cmbBits.SelectedItem.ToString)
            _com.DataBits = Convert.ToInt32(cmbDataBits.SelectedItem.ToString)
            _com.Handshake = Convert.ToInt32(cmbFlowControl.SelectedIndex)
            _com.Parity = Convert.ToInt32(cmbParity.SelectedIndex)
            _com.StopBits = Convert.ToInt32(cmbStopBits.SelectedIndex)
            If WasOpen = True Then _com.Open()
        Catch ex As Exception
            Dim myExc As New Exception("#Error in SetPortProperties", ex)

            RaiseEvent ErrorMessage(Me, myExc)
        End Try
    End Sub

    ''' <summary>
    ''' Hooked to Dispatcher.ShutdownStarted in Init, so the connection is dropped when the
    ''' application's dispatcher shuts down.
    ''' </summary>
    Private Sub Me_HasShutDownStarted(ByVal sender As Object, ByVal e As EventArgs)
        If disposedValue = False Then Dispose()
    End Sub

    ''' <summary>
    ''' Called from the constructor. It fills the fixed combo lists, binds the port list and selects
    ''' the first port when there is one. The auto-detect timer is created here but started only by
    ''' AutoDetectDevice or the save-online button.
    ''' </summary>
    Private Sub Init()
        If TmrUpdateConnection Is Nothing Then
            TmrUpdateConnection = New DispatcherTimer
            TmrUpdateConnection.Interval = TimeSpan.FromMilliseconds(250)
        End If
        Dim sw As New Stopwatch
        sw.Start()
        AddHandler Me.Dispatcher.ShutdownStarted, AddressOf Me_HasShutDownStarted
        _com = New SerialPort
        RaiseEvent Processing(Me, "Init", _com)
        ' Baud rates are strings; BaudRate, GetPortProperties and settings files all match against
        ' this text.
        cmbBits.ItemsSource = "110;300;1200;2400;4800;9600;19200;38400;57600;115200;230400;460800;921600".Split(";")
        cmbDataBits.ItemsSource = "5;6;7;8".Split(";")
        ' Indexes 0 to 4 map to Parity None, Odd, Even, Mark and Space.
        cmbParity.ItemsSource = "1) None;2) Odd;3) Even;4) Mark;5) Space".Split(";")
        ' Indexes 0 to 3 map to StopBits None, One, Two and OnePointFive.
        cmbStopBits.ItemsSource = "0;1;2;1.5".Split(";")
        ' Indexes 0 to 3 map to Handshake None, XOnXOff, RequestToSend and RequestToSendXOnXOff.
        cmbFlowControl.ItemsSource = "NONE;XON/XOFF;Request to send;Request to send XON/XOFF".Split(";")
        cmbPort.ItemsSource = LPorts
        cmbDeviceTitles.ItemsSource = clsPortInfo.GetDeviceTitles

        GetPortProperties()
        If cmbPort.Items.Count > 0 Then cmbPort.SelectedIndex = 0
        sw.Stop()

        TmrAutoDetect = New DispatcherTimer
        TmrAutoDetect.Interval = TimeSpan.FromMilliseconds(250)

    End Sub
    ''' <summary>
    ''' Raises OkPressed before pushing the selected port's device title online.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        RaiseEvent OkPressed()
        If cmbPort.SelectedItem IsNot Nothing Then
            Dim Info As clsPortInfo = cmbPort.SelectedItem
            Info.SetDeviceTitleOnline()
        End If
    End Sub
#Region "Com port events"
    ''' <summary>
    ''' Polls the port until _IsConnected turns false. A read happens only once the pending byte
    ''' count has stayed the same for one poll: with a timeout above 0, counts of 10, 25 and 25 on
    ''' three polls give no read, no read, then one read of all 25 bytes. More than MaxBuffer
    ''' pending bytes, or held-back bytes, force a read. Each read becomes one FromDevice item
    ''' followed by SendToUser, and any exception ends the thread.
    ''' </summary>
    Private Sub ReaderThreadProcess()
        Dim dtLast As Date = Date.Now
        Dim dtLastLinkCheck As Date = Date.Now
        ' Sleep between polls, at least 2 ms.
        Dim Wait As Integer = Math.Max(2, _MinimumReadTimeoutMilliSeconds)
        Dim LastInCount As Integer = 0
        'Calculate big buffer.
        Dim MaxBuffer As Integer = _com.ReadBufferSize
        ' Half the driver buffer, clamped to 1..ReadBufferSize; a 4096-byte buffer gives 2048.
        MaxBuffer = SELREREX.Math.modMath.myTrim(MaxBuffer / 2, 1, _com.ReadBufferSize)

        Dim buf As Byte()
        Dim DoRead As Boolean
        Dim readThreadDataInStream As New List(Of Byte)
        Try
            Do
                If _IsConnected = False Then Exit Do
                If _MinimumReadTimeoutMilliSeconds <= 0 OrElse Date.Now.Subtract(dtLast).TotalMilliseconds > _MinimumReadTimeoutMilliSeconds Then
                    dtLast = Date.Now
                    Dim SinceLastRead As TimeSpan = Date.Now.Subtract(dtLastLinkCheck) 'time since the last telnet link check
                    If _IsTelnetMode Then
                        ' Telnet links are checked at most every 5 s; the serial port is checked
                        ' on every poll.
                        If SinceLastRead.TotalMilliseconds > 5000 Then
                            dtLastLinkCheck = Date.Now
                            If cTelnet.Connected = False Then
                                ' Disconnect only queues the change, so the field is also cleared
                                ' here and the loop exits on its next pass.
                                Disconnect() 'automatically sets _IsConnected to false
                                _IsConnected = False
                            End If
                        End If
                    Else
                        If _com.IsOpen = False Then
                            Disconnect() 'automatically sets _IsConnected to false
                            _IsConnected = False
                        End If
                    End If

                    If _IsConnected Then
                        If _IsTelnetMode = False Then SetBuffersCom()
                        DoRead = True
                        If LastInCount = 0 Then DoRead = False
                        ' A LastInCount of 0 means nothing was pending on the previous poll or a
                        ' read just happened, so this poll only records the count.
                        If _InCount = LastInCount = False And _MinimumReadTimeoutMilliSeconds > 0 Then DoRead = False
                        If _InCount > MaxBuffer Then DoRead = True
                        If readThreadDataInStream.Count > 0 Then DoRead = True
                        'DoRead True => Read and send data...
                        If DoRead Then
                            buf = ReadData()
                            'Just add data to the current stream => if not different direction, to make completely sure not to mix up input and output
                            If _StreamingAllowed = False And _InCount >= MaxBuffer Then
                                If buf IsNot Nothing Then readThreadDataInStream.AddRange(buf)
                            Else
                                If readThreadDataInStream.Count > 0 Then
                                    If buf IsNot Nothing Then readThreadDataInStream.AddRange(buf)
                                    buf = readThreadDataInStream.ToArray
                                    readThreadDataInStream.Clear()
                                End If

                                DataItems.Add(buf, InOutEnum.FromDevice, EncSelector1.CurrentEncoding)
                                Try
                                    RaiseEvent SendToUser(Me, _DataItems)
                                Catch ex As Exception

                                End Try
                            End If
                            ' Resetting forces at least one recording poll before the next read.
                            LastInCount = 0
                        Else
                            LastInCount = _InCount
                        End If
                    End If
                End If
                Thread.Sleep(Wait)
            Loop
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Serial only: copies the driver's pending byte count into _InCount for the reader's
    ''' decisions, then publishes it and the outgoing byte count through the notifying properties.
    ''' </summary>
    Private Sub SetBuffersCom()
        _InCount = _com.BytesToRead
        If _IsConnected Then
            InCount = _InCount
            OutCount = _com.BytesToWrite
        End If
    End Sub
#Region "Events vom com-Port"
    Private Sub _com_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles _com.DataReceived
        'nothing to do: ReaderThread handles that!
    End Sub
    Private Sub _com_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _com.Disposed
    End Sub
    Private Sub _com_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles _com.ErrorReceived
    End Sub
    ''' <summary>
    ''' Raised on a serial port thread, hence the dispatcher for the error. Only a Break condition
    ''' ends the connection, and only when DisconnectOnPinChange is set.
    ''' </summary>
    Private Sub _com_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs) Handles _com.PinChanged
        If e.EventType = SerialPinChange.Break Then
            If DisconnectOnPinChange Then
                Disconnect()
                Dispatcher.BeginInvoke(Sub()
                                           Dim MyException As New Exception("#Error while working with " & PortName & vbNewLine & "Perhaps device is disconnected")
                                           RaiseEvent ErrorMessage(Me, MyException)
                                       End Sub)
            End If
        End If
    End Sub
#End Region

#Region "Status updates"
    Private Sub BwUpdateStatusSlow_DoWork(sender As Object, e As DoWorkEventArgs) Handles BwUpdateStatusSlow.DoWork
        Thread.Sleep(1000)
    End Sub

    ''' <summary>
    ''' Runs on the thread that started the worker, the UI thread after ConnectNow, so it can set
    ''' the ConnectedTime dependency property. It re-arms the worker while connected, giving about
    ''' one update per second.
    ''' </summary>
    Private Sub BwUpdateStatusSlow_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BwUpdateStatusSlow.RunWorkerCompleted
        If _IsConnected = False Then Return
        ConnectedTime = Date.Now.Subtract(_StartConnection)
        If BwUpdateStatusSlow.IsBusy = False Then BwUpdateStatusSlow.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' Waits 10 s, plus 60 s more when connected, before each availability check.
    ''' </summary>
    Private Sub BwUpdatePortAvailable_DoWork(sender As Object, e As DoWorkEventArgs) Handles BwUpdatePortAvailable.DoWork
        Thread.Sleep(10000)
        If _IsConnected Then
            'If there is an opened connection then wait longer to prevent disconnections
            Thread.Sleep(60000)
        End If
    End Sub

    ''' <summary>
    ''' Marks each listed port as available or not by the current system names and updates
    ''' DeviceAvailable for the port in use. It then starts the next wait, so the scan repeats for
    ''' the control's lifetime.
    ''' </summary>
    Private Sub BwUpdatePortAvailable_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BwUpdatePortAvailable.RunWorkerCompleted
        Try
            'Check if there is an entry, which is not a valid entry any more (to be removed)
            Dim Index As Integer = 0
            Dim lPortNames As New List(Of String)
            lPortNames.AddRange(My.Computer.Ports.SerialPortNames)
            Do Until Index > LPorts.Count - 1
                Dim Info As clsPortInfo = LPorts(Index)
                RaiseEvent Processing(Me, "Portscan " & Info.PortName, Info)
                If lPortNames.Contains(Info.PortName) Then
                    If Info.PortName = PortName Then
                        'Aktuell aktive SerialPort erneut gefunden
                        DeviceAvailable = True
                    End If
                    Info.IsAvailable = True
                Else
                    If Info.PortName = PortName Then
                        'Verbunden mit nicht verfügbarem Port
                        DeviceAvailable = False
                    End If
                    Info.IsAvailable = False
                End If
                Index += 1
            Loop
        Catch ex As Exception

        End Try
        If BwUpdatePortAvailable.IsBusy = False Then BwUpdatePortAvailable.RunWorkerAsync()
    End Sub
#End Region
#Region "app events"
    Private Sub ucDeviceComProperties_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
    End Sub
    ''' <summary>
    ''' Fires once after the last DeviceTitle change and stores the title for the selected port.
    ''' </summary>
    Private Sub TmrUpdateTitle_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TmrUpdateTitle.Tick
        TmrUpdateTitle.Stop()
        If cmbPort.SelectedItem IsNot Nothing = True Then
            Dim Info As clsPortInfo = cmbPort.SelectedItem
            clsPortInfo.SetDeviceTitle(Info, DeviceTitle)
        End If
    End Sub
    Private Sub _DataItems_Changed(sender As clsQueueItems, Owner As Object) Handles _DataItems.Changed
    End Sub

    ''' <summary>
    ''' Takes the ToDevice items from DataItems and writes each value in order. More than 99999
    ''' items are all dropped, with a message box, instead of being written.
    ''' </summary>
    Private Sub BwSendToDevice_DoWork(sender As Object, e As DoWorkEventArgs) Handles BwSendToDevice.DoWork
        'Send data to port => data from myQueue!
        Dim ToBeSent As List(Of clsQueueItem) = DataItems.GetAllItems(InOutEnum.ToDevice, True)
        If ToBeSent.Count > 99999 Then
            'I really don´t know if there is any better way to handle bufferoverflow....
            ToBeSent.Clear()
            MessageBox.Show("Error while sending data to device because of buffer overflow in BwSendToDevice_DoWork. Please check the speed and CPU usage!")
        End If
        For n As Integer = 0 To ToBeSent.Count - 1
            WriteData(ToBeSent(n).Value)
        Next
    End Sub
    ''' <summary>
    ''' Restarts the worker while ToDevice items remain in the queue, retrying every 1 ms until
    ''' RunWorkerAsync is accepted.
    ''' </summary>
    Private Sub BwSendToDevice_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BwSendToDevice.RunWorkerCompleted
        If DataItems.ContainsDirection(InOutEnum.ToDevice) Then
            Dim StartResend As Date = Date.Now
            Dim IsResend As Boolean = False
            Do Until IsResend
                Try
                    If BwSendToDevice.IsBusy = False Then BwSendToDevice.RunWorkerAsync()
                    IsResend = True
                Catch ex As Exception
                    IsResend = False
                End Try
                Thread.Sleep(1)
            Loop
        End If
    End Sub
#End Region
#End Region
#End Region

#Region "Button events"
    ''' <summary>
    ''' Shows a wait indicator for a fixed 5 s and asks every port for its local and online title.
    ''' The selected port's title is shown when one is found.
    ''' </summary>
    Private Sub btnGetDeviceTitles_Click(sender As Object, e As RoutedEventArgs)
        ucWaitBallDeviceTitles.Visibility = Windows.Visibility.Visible
        ucWaitBallDeviceTitles.Run = True
        Dim ts As New ThreadStart(AddressOf HideWaitBallForDeviceTitles)
        Dim Th As New Thread(ts)
        Th.IsBackground = True
        Th.Name = "HideWaitBallForDeviceTitles"
        Th.Start()
        Dim DeviceTitle As String
        If cmbPort.SelectedItem IsNot Nothing = True Then
            For Each lP In LPorts
                lP.GetDeviceTitle()
                lP.GetDeviceTitleOnline()
            Next
            DeviceTitle = clsPortInfo.GetDeviceTitle(DirectCast(cmbPort.SelectedItem, clsPortInfo))
            If String.IsNullOrEmpty(DeviceTitle) = False Then
                cmbDeviceTitles.Text = DeviceTitle
            End If
        End If
    End Sub
    ''' <summary>
    ''' Hides the indicator after 5 s, whether or not the lookups have finished, and opens the title
    ''' list.
    ''' </summary>
    Private Sub HideWaitBallForDeviceTitles()
        Thread.Sleep(5000)
        Me.Dispatcher.BeginInvoke(Sub()
                                      ucWaitBallDeviceTitles.Visibility = Windows.Visibility.Collapsed
                                      ucWaitBallDeviceTitles.Run = False
                                      cmbDeviceTitles.IsDropDownOpen = True
                                  End Sub)
    End Sub

    ''' <summary>
    ''' Shows the local title of the newly selected port. An online lookup runs only when that title
    ''' is missing or shorter than 3 characters, and more than 10 s have passed since the stored
    ''' LastStart time. A port that is not free shows the busy image. Errors, such as a cleared
    ''' selection, are ignored.
    ''' </summary>
    Private Sub cmbPort_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbPort.SelectionChanged
        Try
            Dim cpi As clsPortInfo = cmbPort.SelectedItem
            Dim DeviceTitle As String = cpi.GetDeviceTitle
            cmbDeviceTitles.Text = DeviceTitle
            imgIsBusy.Visibility = Windows.Visibility.Collapsed
            RaiseEvent Processing(Me, "Reading local device title", cpi)
            If Date.Now.Subtract(MySettings.Default.LastStart) > TimeSpan.FromSeconds(10) Then
                'App didn´t crash on last start (this starting 10 sec)
                If String.IsNullOrEmpty(DeviceTitle) OrElse DeviceTitle.Length < 3 Then
                    RaiseEvent Processing(Me, "Reading online device title", cpi)
                    cpi.GetDeviceTitleOnline()
                End If
            End If
            If cpi.PortIsFree = False Then
                'Prüfen, ob die serielle Schnittstelle belegt ist!
                imgIsBusy.Visibility = Windows.Visibility.Visible
            End If
        Catch ex As Exception
        End Try
    End Sub


    Private Sub btnAutoDetect_Click(sender As Object, e As RoutedEventArgs) Handles btnAutoDetect.Click
        AutoDetectDevice()
    End Sub
    ''' <summary>
    ''' Starts the detection chain at state START on the next tick.
    ''' </summary>
    Public Sub AutoDetectDevice()
        RaiseEvent Processing(Me, "Autodetecting device", Nothing)
        TmrAutoDetect.Tag = "START"
        TmrAutoDetect.Start()
    End Sub
    ''' <summary>
    ''' Handles one state per 250 ms tick. The timer is stopped on entry and restarted only if the
    ''' next Tag is not STOPTIMER, so long steps never overlap. Detection runs START, SEARCHPORTS,
    ''' READONLINEPATH, GETSETTINGS, ANALYZE, END; saving runs SAVESTART, CHECKONLINEPATH, SAVE,
    ''' UPLOAD, END. A step with nothing to do jumps to END, so a full detection takes at least six
    ''' ticks, about 1.5 s.
    ''' </summary>
    Private Sub TmrAutoDetect_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrAutoDetect.Tick

        TmrAutoDetect.Stop()
        txtOnlineState.Text = TmrAutoDetect.Tag.ToString
        Dim Type As String = TmrAutoDetect.Tag.ToString
        RaiseEvent Processing(Me, Type, Nothing)

        Select Case Type
            Case "SAVESTART"
                ucWaitBallAutoDetect.Visibility = Windows.Visibility.Visible
                ucWaitBallAutoDetect.Run = True
                TmrAutoDetect.Tag = "CHECKONLINEPATH"
            Case "CHECKONLINEPATH"
                If cmbPort.SelectedItem Is Nothing Then
                    MessageBox.Show("No port selected to save! Procedure will stop now without saving data.")
                    TmrAutoDetect.Tag = "END"
                Else
                    Dim pi As clsPortInfo = cmbPort.SelectedItem
                    If String.IsNullOrEmpty(pi.SettingsPathOnline) Then
                        pi.GetDeviceTitleOnline()
                    End If
                    TmrAutoDetect.Tag = "SAVE"
                End If
            Case "SAVE"
                TmrAutoDetect.Tag = "END"
                Dim PortInfo As clsPortInfo = cmbPort.SelectedItem
                ' Only when an online settings path exists is the file written under the documents
                ' folder's settings\devices, named by the device's unique id, and the upload
                ' scheduled; otherwise the chain ends.
                If String.IsNullOrEmpty(PortInfo.SettingsPathOnline) = False Then
                    Dim WebPath As New Uri(PortInfo.SettingsPathOnline, UriKind.Absolute)
                    Dim File As String = SELREREX.SystemMain.modSystem.DocumentPath & "settings\devices\" & PortInfo.DeviceUniqueIdByteString & ".xml"
                    SELREREX.FileSystem.modFileSystem.CreateDirectories(New IO.FileInfo(File).Directory)
                    SaveSetting(New IO.FileInfo(File))

                    TmrAutoDetect.Tag = "UPLOAD"
                End If
            Case "UPLOAD"
                Dim PortInfo As clsPortInfo = cmbPort.SelectedItem
                Dim WebPath As New Uri(PortInfo.SettingsPathOnline, UriKind.Absolute)
                Dim File As String = SELREREX.SystemMain.modSystem.DocumentPath & "settings\devices\" & PortInfo.DeviceUniqueIdByteString & ".xml"
                Try
                    ' Uploads with a 5000 ms timeout; the outcome is reported in a message box
                    ' either way.
                    My.Computer.Network.UploadFile(File, WebPath, "ONLINE_DB_USER", "ONLINE_DB_PASSWORD", True, 5000)
                    Windows.MessageBox.Show("Data stored in online database")
                Catch ex As Exception
                    Windows.MessageBox.Show("Data not stored in online database: " & ex.Message)
                End Try
                TmrAutoDetect.Tag = "END"
            Case "START"
                ucWaitBallAutoDetect.Visibility = Windows.Visibility.Visible
                ucWaitBallAutoDetect.Run = True
                TmrAutoDetect.Tag = "SEARCHPORTS"
            Case "SEARCHPORTS"
                btnRefreshPorts_Click(Nothing, Nothing)
                If cmbPort.Items.Count > 0 Then
                    'There are 2 possible ways to find out the local devices unique identifier (it takes some time)
                    'Either opening every configured PortName and save the delivered value to settings
                    'Or open all available ports and check if one delivers the expected value / disconnect if not.
                    ' The 2nd one could force heavy disconnections if the device is sensitive
                    ' Ok => let´s open every single device and store the delivered id of the device (hardware level)==> allows to configure this computer to the port ordering
                    If cmbPort.SelectedItem Is Nothing Then cmbPort.SelectedItem = cmbPort.Items.Item(0)
                    TmrAutoDetect.Tag = "READONLINEPATH"
                Else
                    TmrAutoDetect.Tag = "END"
                End If
            Case "READONLINEPATH"
                Dim pi As clsPortInfo = cmbPort.SelectedItem
                pi.GetDeviceTitleOnline()
                TmrAutoDetect.Tag = "GETSETTINGS"

            Case "GETSETTINGS"
                Dim PortInfo As clsPortInfo = cmbPort.SelectedItem
                TmrAutoDetect.Tag = "END"
                If String.IsNullOrEmpty(PortInfo.SettingsPathOnline) = False Then
                    Dim WebPath As New Uri(PortInfo.SettingsPathOnline, UriKind.Absolute)
                    Dim File As String = SELREREX.SystemMain.modSystem.DocumentPath & "settings\devices\" & PortInfo.DeviceUniqueIdByteString & ".xml"
                    SELREREX.FileSystem.modFileSystem.CreateDirectories(New IO.FileInfo(File).Directory)
                    Try
                        ' Downloads the device's settings with overwrite enabled. ANALYZE follows
                        ' only when the file exists afterwards; otherwise the chain ends.
                        My.Computer.Network.DownloadFile(WebPath, File, "ONLINE_DB_USER", "ONLINE_DB_PASSWORD", False, 5000, True)
                        If IO.File.Exists(File) Then
                            TmrAutoDetect.Tag = "ANALYZE"
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Case "ANALYZE"
                Dim PortInfo As clsPortInfo = cmbPort.SelectedItem
                Dim File As String = SELREREX.SystemMain.modSystem.DocumentPath & "settings\devices\" & PortInfo.DeviceUniqueIdByteString & ".xml"
                ' Applying the downloaded file queues a disconnect of any open link and re-selects
                ' the port by its unique id.
                LoadSetting(New IO.FileInfo(File))
                cmbPort.IsDropDownOpen = False
                TmrAutoDetect.Tag = "END"
            Case "END"
                ucWaitBallAutoDetect.Visibility = Windows.Visibility.Collapsed
                ucWaitBallAutoDetect.Run = False
                TmrAutoDetect.Tag = "STOPTIMER"
                txtOnlineState.Text = ""
                RaiseEvent Processing(Me, "", Nothing)
        End Select
        If TmrAutoDetect.Tag.ToString <> "STOPTIMER" Then TmrAutoDetect.Start()

    End Sub

    ''' <summary>
    ''' Starts the save chain at SAVESTART.
    ''' </summary>
    Private Sub btnSaveOnline_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveOnline.Click
        TmrAutoDetect.Tag = "SAVESTART"
        TmrAutoDetect.Start()
    End Sub
#End Region

#Region "ITerminalDsp"
    Public Sub OnDataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromDevice
    End Sub
    ''' <summary>
    ''' Moves the user's ToDevice items into this control's queue and starts the sending worker if
    ''' it is idle. A busy worker picks them up through its restart check.
    ''' </summary>
    Public Sub OnDataReceivedFromUser(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromUser
        Dim toBeSent As List(Of clsQueueItem) = datas.GetAllItems(InOutEnum.ToDevice, True)
        DataItems.AddRange(toBeSent.ToArray)
        If BwSendToDevice.IsBusy = False Then BwSendToDevice.RunWorkerAsync()
    End Sub
#End Region


    Public Property SelectionInfo As SelectionInfo Implements ITerminalDsp.SelectionInfo

    Public Event SendToDevice As ITerminalDsp.SendToDeviceEventHandler Implements ITerminalDsp.SendToDevice
    Public Event SendToUser As ITerminalDsp.SendToUserEventHandler Implements ITerminalDsp.SendToUser


    Private Sub _cTelnet_DataAvailable(sender As Object, e As TelnetDataAvailableEventArgs) Handles _cTelnet.DataAvailable
        'Data from DIRECTION
        Dim b() As Byte = EncSelector1.CurrentEncoding.GetBytes(e.Data)
        DataItems.Add(b, InOutEnum.FromDevice, EncSelector1.CurrentEncoding)
        RaiseEvent SendToUser(Me, _DataItems)
    End Sub
    Private Sub _cTelnet_Disconnected(sender As Object, e As EventArgs) Handles _cTelnet.Disconnected
        ' DisconnectOnPinChange also governs telnet drops: a lost link disconnects and reports
        ' only when it is set.
        If DisconnectOnPinChange Then
            Disconnect()
            Dispatcher.BeginInvoke(Sub()
                                       Dim MyException As New Exception(cTelnet.Hostname & " disconnected:" & cTelnet.Port & vbNewLine & "Perhaps device is disconnected")
                                       RaiseEvent ErrorMessage(Me, MyException)
                                   End Sub)
        End If
    End Sub
    Private Sub _cTelnet_ErrorEvent(ByVal sender As Object, e As Exception) Handles _cTelnet.ErrorEvent
        ' Reading host and port can fail once the client is gone, so "NOTHING" and "-" are used in
        ' that case. The original error is kept as the InnerException.
        Dispatcher.BeginInvoke(Sub()
                                   Dim IP As String = "NOTHING"
                                   Dim Port As String = "-"
                                   Try
                                       IP = cTelnet.Hostname
                                       Port = cTelnet.Port.ToString
                                   Catch ex As Exception
                                   End Try
                                   Dim MyException As New Exception("#Error [652029] while working with '" & IP & ":" & Port & "'" & vbNewLine & "Perhaps device is disconnected", e)
                                   RaiseEvent ErrorMessage(Me, MyException)
                               End Sub)
    End Sub

#Region "Telnet"
    ''' <summary>
    ''' Handles both Checked and Unchecked and is also called directly with Nothing. The work is
    ''' queued on the dispatcher, so _IsTelnetMode changes only after the caller finishes.
    ''' </summary>
    Private Sub chkTelnet_Checked(sender As Object, e As RoutedEventArgs) Handles chkTelnet.Checked, chkTelnet.Unchecked
        Try
            Me.Dispatcher.BeginInvoke(Sub()
                                          _IsTelnetMode = chkTelnet.IsChecked.Value
                                          If chkTelnet.IsChecked Then
                                              cmbTelnetPort.Visibility = Windows.Visibility.Visible
                                              cmbTelnetIp.Visibility = Windows.Visibility.Visible
                                          Else
                                              cmbTelnetPort.Visibility = Windows.Visibility.Collapsed
                                              cmbTelnetIp.Visibility = Windows.Visibility.Collapsed
                                          End If
                                      End Sub)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnSearchPort_Click(sender As Object, e As RoutedEventArgs) Handles btnSearchPort.Click
        ' Creates the scanner window once and shows the same window again on later clicks.
        If WndPortScanner Is Nothing Then WndPortScanner = New WndPortScanner
        WndPortScanner.Show()
    End Sub
#End Region

    ''' <summary>
    ''' Holds a byte array together with a flag that marks it as being sent.
    ''' </summary>
    Private Class AudioParameters
        Public Data As Byte()
        Public IsSending As Boolean
        Public Sub New(Data As Byte(), IsSending As Boolean)
            Me.Data = Data
            Me.IsSending = IsSending
        End Sub
    End Class

End Class
