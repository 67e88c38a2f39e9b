' Writes terminal traffic to a text file chosen by the user and echoes each written chunk in the
' page. Incoming device and user items are turned into byte arrays, optionally prefixed with a
' timestamp and direction tag, and appended to a shared queue under the SynEvent lock. A
' BackgroundWorker takes one entry per run, appends it to the current target file and posts the
' display update to the Dispatcher. RunWorkerCompleted restarts the worker while entries remain,
' so chunks are written one at a time in arrival order. Choosing a new file through the dialog or
' the Enter key empties that file before logging into it.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports AlteTro.clsCommands

Partial Public Class PageFileWriter
    Inherits Page
    Implements ITerminalDsp

#Disable Warning
    ''' <summary>
    ''' PluginActive mirrors the chkActive box, and PluginEnabled is true while the path box holds
    ''' text; device data is written only when both are set.
    ''' </summary>
    Public PluginActive As Boolean
    Public PluginEnabled As Boolean

#Enable Warning

    Private WithEvents DlgSave As System.Windows.Forms.SaveFileDialog
    Dim Data() As Byte
    Dim _DataString As String
    ''' <summary>
    ''' Target of every write; if no file was chosen before the first write, the worker falls back
    ''' to a default log file.
    ''' </summary>
    Dim _LastFile As FileInfo
    Dim WithEvents BWSaver As New BackgroundWorker
    ''' <summary>
    ''' FIFO of chunks shared by the UI thread and the worker, so every access holds the SynEvent
    ''' lock; a Nothing entry only starts the worker and is skipped when dequeued.
    ''' </summary>
    Dim Queue As New Generic.List(Of Byte())
    Dim SynEvent As Object = New Object

    Public Property SelectionInfo As SelectionInfo Implements ITerminalDsp.SelectionInfo

    Public Property Encoding As System.Text.Encoding Implements ITerminalDsp.Encoding
    Public Property PluginIndex As Integer Implements ITerminalDsp.PluginIndex

    Public Event SendToDevice As ITerminalDsp.SendToDeviceEventHandler Implements ITerminalDsp.SendToDevice

    Public Event SendToUser As ITerminalDsp.SendToUserEventHandler Implements ITerminalDsp.SendToUser

    Public ReadOnly Property Icon As System.Windows.Media.ImageSource Implements ITerminalDsp.Icon
        Get
            Return (New System.Windows.Media.Imaging.BitmapImage(SELREREX.Web.WPF.modWeb.GetNavigationUri("/Images/Save.png")))
        End Get
    End Property

    Public ReadOnly Property PublicToolbar As System.Windows.Controls.TabItem Implements ITerminalDsp.PublicToolbar
        Get
            Return Nothing
        End Get
    End Property

    Private Sub btnOpenFile_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOpenFile.Click
        ' The dialog is built once and reused, so the initial directory is applied only on first
        ' use, while the file name is refreshed from settings each time.
        If (DlgSave Is Nothing) Then
            DlgSave = New System.Windows.Forms.SaveFileDialog()
            If (Not String.IsNullOrEmpty(My.Settings.InitDirectorySave)) Then
                DlgSave.InitialDirectory = My.Settings.InitDirectorySave
            End If
            DlgSave.Filter = "Text file (*.txt)|*.txt"
            DlgSave.FilterIndex = 0
        End If
        If Not String.IsNullOrEmpty(My.Settings.InitFileSave) Then
            DlgSave.FileName = My.Settings.InitFileSave
        End If

        If (DlgSave.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
            Dim myFile As New System.IO.FileInfo(DlgSave.FileName)
            SaveFile(myFile, False, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' With AppendData False the file becomes the new target, the chosen path is persisted, and the
    ''' file is emptied on the UI thread; the Data argument is queued either way.
    ''' </summary>
    Private Sub SaveFile(ByVal fi As FileInfo, ByVal AppendData As Boolean, ByVal Data As Byte())
        If fi Is Nothing Then
            Return
        End If
        _LastFile = fi

        If Not AppendData Then
            My.Settings.InitDirectorySave = fi.Directory.FullName
            My.Settings.InitFileSave = fi.FullName
            My.Settings.Save()
            Me.Dispatcher.BeginInvoke(Sub()
                                          txtPressEnter.Visibility = Windows.Visibility.Collapsed

                                          ' Detection must run before the delete below because it
                                          ' reads the old file's content; a file that does not
                                          ' exist yet gets Unicode.
                                          If Me.EncodingSelector1.AutoDetect Then
                                              If fi.Exists Then
                                                  Dim detectedEncoding = clsTextEncodingDetector.GetFileEncoding(fi)
                                                  Me.EncodingSelector1.Encoding = detectedEncoding
                                              Else
                                                  Me.EncodingSelector1.Encoding = System.Text.Encoding.Unicode
                                              End If
                                          End If

                                          Try
                                              If fi.Exists Then
                                                  fi.Delete()
                                              End If
                                          Catch ex As Exception
                                              Me.txtError.Text = "#ERROR while deleting file! " & ex.Message
                                              Me.ErrorGrid.Visibility = Windows.Visibility.Visible
                                          End Try
                                          txtWriterContent.Text = ""
                                          txtFileSave.Text = fi.FullName

                                          Try
                                              ' Writing zero bytes with append False leaves an
                                              ' existing file empty and creates a missing one, so
                                              ' later appends start from nothing.
                                              My.Computer.FileSystem.WriteAllBytes(Me._LastFile.FullName, New Byte() {}, False)
                                          Catch ex As Exception
                                              If fMessageBox Is Nothing Then
                                                  fMessageBox = New frmMessageBox
                                              End If
                                              fMessageBox.ShowMessage("#Error 100871 in PageFileWriter:SaveFile: " & ex.Message)
                                          End Try
                                      End Sub)
        End If

        SyncLock SynEvent
            Queue.Add(Data)
        End SyncLock
        ' IsBusy prevents a second run from being started while one is running; leftover entries
        ' are picked up by RunWorkerCompleted.
        If Not BWSaver.IsBusy Then BWSaver.RunWorkerAsync()

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Me.ErrorGrid.Visibility = Windows.Visibility.Collapsed
        Me.txtWriterContent.Text = ""
        Me.PluginActive = Me.chkActive.IsChecked
        Me.txtPressEnter.Visibility = Windows.Visibility.Collapsed
        ' Setting Text here raises TextChanged, which sets PluginEnabled to True whenever a saved
        ' path exists.
        Me.txtFileSave.Text = My.MySettings.Default.InitFileSave
    End Sub


    Public ReadOnly Property Grid As System.Windows.Controls.Grid Implements ITerminalDsp.Grid
        Get
            Return Me.ShareGrid
        End Get
    End Property

    Public ReadOnly Property PluginTitle As String Implements ITerminalDsp.PluginTitle
        Get
            Return "File writer"
        End Get
    End Property

    Public Sub Clear() Implements ITerminalDsp.Clear

    End Sub

    Dim TagsActive As Boolean = True
    Private fMessageBox As frmMessageBox

    Private Delegate Sub OnDataReceivedFromDeviceDelegate(ByVal sender As ITerminalDsp, ByRef datas As clsQueueItems)

    Public Sub OnDataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromDevice
        If Not Me.PluginActive Then Exit Sub
        If Not Me.PluginEnabled Then Exit Sub
        ' Off the UI thread the items are copied into a new collection and this method is posted
        ' again to the Dispatcher, so the UI-thread branch reads the encoding selector and queue
        ' from its own thread.
        If (Not Me.Dispatcher.CheckAccess) Then
            Dim e = New OnDataReceivedFromDeviceDelegate(AddressOf OnDataReceivedFromDevice)
            Dim x = datas.GetAllItems(InOutEnum.Unknown, False)

            ' Clone the datas item to prevent thread errors
            Dim q = New clsQueueItems
            q.AddRange(x.ToArray)

            Me.Dispatcher.BeginInvoke(e, Me, q)
        Else
            SyncLock SynEvent
                Dim Q = datas.GetAllItems(InOutEnum.Unknown, False)
                For i = 0 To Q.Count - 1
                    Dim item = Q(i)
                    Dim DataToSave = item.Value
                    ' With tags on, each line starts with the entry time plus milliseconds padded
                    ' to three digits, e.g. 7 ms gives ".007"; ", IN:" and ",OUT:" are both five
                    ' characters, so the text starts in the same column, quoted with single quotes
                    ' for input and double quotes for output.
                    If Me.TagsActive Then
                        If item.Direction = InOutEnum.FromDevice Then
                            DataToSave = item.Encoding.GetBytes(item.DateOfEntry.ToString & "." & item.DateOfEntry.Millisecond.ToString("000") & ", IN: '" & item.Text & "'" & vbCrLf)
                        ElseIf item.Direction = InOutEnum.ToDevice Then
                            DataToSave = item.Encoding.GetBytes(item.DateOfEntry.ToString & "." & item.DateOfEntry.Millisecond.ToString("000") & ",OUT: """ & item.Text & """" & vbCrLf)
                        End If
                    End If
                    ' The selector follows the encoding of the last item, and the worker decodes
                    ' the echoed bytes with it.
                    Me.EncodingSelector1.Encoding = item.Encoding
                    Queue.Add(DataToSave)
                    If Not Me.BWSaver.IsBusy Then Me.BWSaver.RunWorkerAsync()
                Next

            End SyncLock
        End If
    End Sub

    Public Sub OnDataReceivedFromUser(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromUser
        ' User data is checked only against PluginActive here; PluginEnabled decides per item
        ' whether it is queued.
        If Me.PluginActive Then
            'Add data to queue synchronized on single thread
            SyncLock SynEvent
                Dim Q = datas.GetAllItems(InOutEnum.Unknown, False)
                For i = 0 To Q.Count - 1
                    Dim item = Q(i)

                    If Me.PluginEnabled Then

                        Dim DataToSave = item.Value
                        If Me.TagsActive Then

                            If item.Direction = InOutEnum.FromDevice Then
                                DataToSave = item.Encoding.GetBytes(item.DateOfEntry.ToString & "." & item.DateOfEntry.Millisecond.ToString("000") & ", IN: '" & item.Text & "'" & vbCrLf)
                            ElseIf item.Direction = InOutEnum.ToDevice Then
                                DataToSave = item.Encoding.GetBytes(item.DateOfEntry.ToString & "." & item.DateOfEntry.Millisecond.ToString("000") & ",OUT: """ & item.Text & """" & vbCrLf)
                            End If
                        End If

                        Queue.Add(DataToSave)
                    End If
                    ' The worker is started even when nothing was queued; an empty queue makes its
                    ' run a no-op.
                    If Not Me.BWSaver.IsBusy Then Me.BWSaver.RunWorkerAsync()
                Next

            End SyncLock
        End If
    End Sub

    Private Sub txtFileSave_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtFileSave.KeyDown
        txtPressEnter.Visibility = Windows.Visibility.Visible
        If (e.Key = System.Windows.Input.Key.Enter) Then
            e.Handled = True

            Try
                Dim myFile As FileInfo
                ' The check looks for a dot anywhere in the path, e.g. "C:\logs\run" becomes
                ' "C:\logs\run.txt" but "C:\my.dir\run" stays unchanged.
                If Not txtFileSave.Text.Contains(".") Then
                    txtFileSave.Text &= ".txt"
                End If
                myFile = New System.IO.FileInfo(txtFileSave.Text)

                ' Exceptions are swallowed, so an invalid path just leaves the current target
                ' unchanged.
                SaveFile(myFile, False, Nothing)
            Catch ex As System.Exception

            End Try
        End If
        If (e.Key = System.Windows.Input.Key.Escape) Then
            txtPressEnter.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    Private Sub txtFileSave_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtFileSave.KeyUp
        If Not String.IsNullOrEmpty(txtFileSave.Text) Then
            ' Stores every nonempty edit as the file name proposed by the dialog and shown in the
            ' path box by the constructor.
            My.Settings.InitFileSave = txtFileSave.Text
        End If
    End Sub

    ''' <summary>
    ''' Handles exactly one queue entry per run; the file write happens outside the lock so
    ''' producers are not blocked by disk I/O.
    ''' </summary>
    Private Sub BWSaver_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWSaver.DoWork
        System.Threading.Thread.Sleep(1)
        Dim itm As Byte() = Nothing
        SyncLock SynEvent
            If Queue.Count > 0 Then
                itm = Queue(0)
                Queue.RemoveAt(0)
            End If
        End SyncLock
        Dim Ex As Exception = Nothing
        If itm IsNot Nothing Then
            If _LastFile Is Nothing Then
                ' Used when data arrives before any file was chosen.
                _LastFile = New FileInfo(SELREREX.SystemMain.modSystem.DocumentPath() & "log\default.txt")
            End If
            ' FileInfo caches Exists, so Refresh is needed to see files created or deleted since
            ' the object was made.
            _LastFile.Refresh()
            If Not _LastFile.Exists Then
                SELREREX.FileSystem.modFileSystem.CreateDirectories(_LastFile.Directory)
                ' Appending below creates the file; it is not emptied again afterwards.
                SaveFile(_LastFile, True, Nothing)
            End If
            Try
                ' Appending keeps everything written earlier; a failure is kept in Ex and reported
                ' on the UI thread instead of ending the run.
                My.Computer.FileSystem.WriteAllBytes(_LastFile.FullName, itm, True)
            Catch ex2 As Exception
                Ex = ex2
            End Try
            ' itm and Ex are captured by the lambda, so the display shows exactly the bytes this
            ' run attempted to write.
            Me.Dispatcher.BeginInvoke(Sub()
                                          Me.txtRealFileName.Text = _LastFile.FullName

                                          If Ex IsNot Nothing Then
                                              Me.txtError.Text = "#ERROR while writing bytes to file! " & Ex.Message
                                              Me.ErrorGrid.Visibility = Windows.Visibility.Visible
                                          End If

                                          Me.txtWriterContent.AppendText(Me.EncodingSelector1.Encoding.GetString(itm))
                                          ' Moving the caret and scrolling keep the newest text in
                                          ' view as the log grows.
                                          Me.txtWriterContent.CaretIndex = Me.txtWriterContent.Text.Length
                                          Me.txtWriterContent.ScrollToEnd()
                                      End Sub)
        End If

    End Sub

    Private Sub BWSaver_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWSaver.RunWorkerCompleted
        SyncLock SynEvent
            ' Restarts the worker while entries remain, which, together with the one-entry DoWork,
            ' drains the queue in order.
            If Queue.Count > 0 Then
                If Not Me.BWSaver.IsBusy Then Me.BWSaver.RunWorkerAsync()
            End If
        End SyncLock
    End Sub

    Private Sub btnDismissError_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnDismissError.Click
        Me.ErrorGrid.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Handles both Checked and Unchecked, so the flag follows the box in both directions.
    ''' </summary>
    Private Sub chkActive_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkActive.Checked, chkActive.Unchecked
        Me.PluginActive = chkActive.IsChecked
    End Sub

    Private Sub txtFileSave_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtFileSave.TextChanged
        Me.txtPressEnter.Visibility = Windows.Visibility.Visible
        ' An empty path box disables writing until a path is entered again.
        Me.PluginEnabled = txtFileSave.Text.Length > 0
    End Sub

    Private Sub txtPressEnter_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles txtPressEnter.MouseLeftButtonDown
        Me.txtPressEnter.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' No per-file settings are kept; the target path lives in application settings instead.
    ''' </summary>
    Public Sub LoadSetting(fi As System.IO.FileInfo) Implements ITerminalDsp.LoadSetting

    End Sub

    Public Sub SaveSetting(fi As System.IO.FileInfo) Implements ITerminalDsp.SaveSetting

    End Sub

    ''' <summary>
    ''' Toggles whether queued items get the timestamp and direction prefix; items already queued
    ''' keep their format.
    ''' </summary>
    Private Sub chkInOutTag_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkInOutTag.Checked, chkInOutTag.Unchecked
        Try
            Me.TagsActive = Me.chkInOutTag.IsChecked
        Catch ex As Exception

        End Try
    End Sub

End Class
