' Lets the user pick a file, decodes its bytes into text (with optional Motorola conversion),
' shows that text, and sends it to the device on a background thread. Files arrive in LoadFile
' from three places: the open dialog, Enter in the path box, or the reload button. LoadFile
' remembers the file in _LastFile, stores its path in settings and restarts a watcher on that one
' file. A change to the file only shows a banner on the UI thread until the user reloads. The
' decoded text in _DataString is the state the send thread reads.
Imports System.IO
Imports System.Threading
Imports AlteTro.TB.Web.WPF
Imports System.Windows.Controls.Primitives
Imports System.Text
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls

Public Class PageFileReader
    Implements ITerminalDsp

    ''' <summary>
    ''' Created on the first click and then reused, so the filter and start directory are set only
    ''' once per page.
    ''' </summary>
    Dim WithEvents DlgOpen As System.Windows.Forms.OpenFileDialog
    Private WithEvents FileWatcher As FileSystemWatcher
    ''' <summary>
    ''' Raw bytes of the last loaded file; _DataString holds the decoded text, converted when the
    ''' file is a .mot, which is both displayed and sent.
    ''' </summary>
    Private Data As Byte()
    Private _DataString As String
    Private _LastFile As FileInfo
    Public Property SelectionInfo As SelectionInfo Implements ITerminalDsp.SelectionInfo
    Public Property Encoding As Encoding Implements ITerminalDsp.Encoding

    Public Property PluginIndex As Integer Implements ITerminalDsp.PluginIndex

    Public Event SendToDevice As ITerminalDsp.SendToDeviceEventHandler Implements ITerminalDsp.SendToDevice
    Public Event SendToUser As ITerminalDsp.SendToUserEventHandler Implements ITerminalDsp.SendToUser

    Public ReadOnly Property Icon As System.Windows.Media.ImageSource Implements ITerminalDsp.Icon
        Get
            Return New BitmapImage(modWeb.GetNavigationUri("/Images/Load.png"))
        End Get
    End Property

    Public ReadOnly Property PublicToolbar As TabItem Implements ITerminalDsp.PublicToolbar
        Get
            Return Nothing
        End Get
    End Property

#Region "DIRECT SEND PAGE"
    Private Sub btnOpenFile_Click(sender As Object, e As RoutedEventArgs) Handles btnOpenFile.Click

        If DlgOpen Is Nothing Then
            DlgOpen = New Forms.OpenFileDialog

            If Not String.IsNullOrEmpty(My.Settings.InitDirectoryLoad) Then DlgOpen.InitialDirectory = My.Settings.InitDirectoryLoad
            DlgOpen.Multiselect = False
            DlgOpen.Filter = "Text file (*.txt)|*.txt|All files (*.*)|*.*|Motorola (*.mot)|*.mot"
            ' Select text file filter by default
            DlgOpen.FilterIndex = 0
        End If
        ' Set on every open, not just the first, so the dialog starts on the latest path typed in
        ' the box or loaded.
        If Not String.IsNullOrEmpty(My.Settings.InitFileLoad) Then DlgOpen.FileName = My.Settings.InitFileLoad


        If DlgOpen.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Dim fi = New FileInfo(DlgOpen.FileName)
            LoadFile(fi)

        End If

    End Sub


    Private Sub LoadFile(fi As FileInfo)
        ' Nothing is loaded yet when reload is pressed before any file, so the page is left
        ' unchanged.
        If fi Is Nothing Then Exit Sub
        _LastFile = fi

        My.Settings.InitDirectoryLoad = fi.Directory.FullName
        My.Settings.InitFileLoad = fi.FullName
        My.Settings.Save()

        ' The old watcher is disposed first so that only the currently loaded file raises change
        ' events.
        If FileWatcher IsNot Nothing Then FileWatcher.Dispose()
        FileWatcher = New FileSystemWatcher(fi.Directory.FullName)
        FileWatcher.IncludeSubdirectories = False
        FileWatcher.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.Size Or NotifyFilters.LastWrite
        ' The bare file name as filter, in its own directory and without subdirectories, limits
        ' events to this single file.
        FileWatcher.Filter = fi.Name
        FileWatcher.EnableRaisingEvents = True

        ' The detected encoding is applied only when the selector is in auto-detect mode;
        ' otherwise the user's chosen encoding decodes the bytes.
        Dim Encoding = clsTextEncodingDetector.GetFileEncoding(fi)
        If EncodingSelector1.AutoDetect Then EncodingSelector1.Encoding = Encoding

        Data = My.Computer.FileSystem.ReadAllBytes(fi.FullName)
        _DataString = EncodingSelector1.Encoding.GetString(Data)


        ' Lower-casing makes the check case-insensitive, so ".MOT" is also converted, and the
        ' converted text replaces the decoded text.
        If fi.Extension.ToLower = ".mot" Then
            Dim oMot As New clsMotorola
            _DataString = oMot.InterpreterToString(_DataString)

        End If


        txtReaderContent.Text = _DataString

        txtFileRead.Text = fi.FullName
        txtPressEnter.Visibility = Windows.Visibility.Collapsed
    End Sub

    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez les initialisations supplémentaires après l'appel à InitializeComponent().
        HasChangedGrid.Visibility = Windows.Visibility.Collapsed

        txtReaderContent.Text = ""
        txtFileRead.Text = My.Settings.InitFileLoad
        txtPressEnter.Visibility = Windows.Visibility.Collapsed

    End Sub

    Public ReadOnly Property Grid As Grid Implements ITerminalDsp.Grid
        Get
            Return ShareGrid
        End Get

    End Property
    Public ReadOnly Property PluginTitle As String Implements ITerminalDsp.PluginTitle
        Get
            Return "File reader"
        End Get
    End Property
    Public Sub Clear() Implements ITerminalDsp.Clear
    End Sub

    ''' <summary>
    ''' Incoming data from either direction is ignored; this page only sends.
    ''' </summary>
    Public Sub OnDataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromDevice
    End Sub
    Public Sub OnDataReceivedFromUser(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromUser
    End Sub

    Private Sub btnSendNow_Click(sender As Object, e As RoutedEventArgs) Handles btnSendNow.Click
        Dim tIoConsole As ThreadStart
        Dim thIoConsole As Thread

        tIoConsole = New ThreadStart(AddressOf ThSendNow)
        thIoConsole = New Thread(tIoConsole)
        thIoConsole.Name = "PageFileReader"

        thIoConsole.Start()
        ' The button stays disabled until ThSendNow re-enables it, so a second send cannot start
        ' while one is running.
        btnSendNow.IsEnabled = False


    End Sub

    ''' <summary>
    ''' Runs on its own thread: the whole current text becomes one queue item, encoded with the
    ''' selector's current encoding and marked for the device, and SendToDevice is raised with a
    ''' one-item list. Handlers therefore run on this thread, and re-enabling the button is posted
    ''' to the UI thread through the dispatcher.
    ''' </summary>
    Private Sub ThSendNow()
        Dim data As New clsQueueItem
        data.FromString(_DataString, EncodingSelector1.CurrentEncoding)

        data.Direction = InOutEnum.ToDevice
        Dim list As New clsQueueItems
        list.Add(data)


        RaiseEvent SendToDevice(Me, list)
        Me.Dispatcher.BeginInvoke(Sub()
                                      btnSendNow.IsEnabled = True
                                  End Sub)
    End Sub

    ''' <summary>
    ''' Watcher events arrive on a background thread, so the banner is shown through the dispatcher;
    ''' the file itself is reloaded only when the user clicks reload.
    ''' </summary>
    Private Sub FileWatcher_Changed(sender As Object, e As System.IO.FileSystemEventArgs) Handles FileWatcher.Changed
        Me.Dispatcher.BeginInvoke(Sub()
                                      HasChangedGrid.Visibility = Windows.Visibility.Visible
                                  End Sub)
    End Sub

    Private Sub btnReloadFile_Click(sender As Object, e As RoutedEventArgs) Handles btnReloadFile.Click
        LoadFile(_LastFile)
        HasChangedGrid.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Any key shows the press-Enter hint. Enter is marked handled and loads the typed path; a
    ''' missing file gives a warning, and exceptions from a malformed path are shown as a message
    ''' instead of escaping.
    ''' </summary>
    Private Sub txtFileRead_KeyDown(sender As Object, e As KeyEventArgs) Handles txtFileRead.KeyDown


        txtPressEnter.Visibility = Windows.Visibility.Visible
        If e.Key = Key.Enter Then
            e.Handled = True
            Try
                Dim fi = New FileInfo(txtFileRead.Text)
                If Not fi.Exists Then
                    MessageBox.Show("File not found: " & fi.FullName, PluginTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    Exit Sub
                End If

                LoadFile(fi)
            Catch ex As Exception
                MessageBox.Show(ex.Message, PluginTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The typed path goes into settings on each key release, but settings are written to disk only
    ''' when LoadFile runs.
    ''' </summary>
    Private Sub txtFileRead_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtFileRead.KeyUp
        If Not String.IsNullOrEmpty(txtFileRead.Text) Then My.Settings.InitFileLoad = txtFileRead.Text

    End Sub

    Private Sub txtPressEnter_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles txtPressEnter.MouseLeftButtonDown
        txtPressEnter.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub txtFileRead_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFileRead.TextChanged
        txtPressEnter.Visibility = Windows.Visibility.Visible
    End Sub

    Public Sub LoadSetting(fi As IO.FileInfo) Implements ITerminalDsp.LoadSetting


    End Sub

    Public Sub SaveSetting(fi As FileInfo) Implements ITerminalDsp.SaveSetting


    End Sub

#End Region

End Class
