' Runs a five-step Motorola programming wizard in a frame, going from the welcome page through the
' file reader, erase settings and send pages to a graphic page, either by the Next button or by a
' three-second auto-advance timer. Data to program is shared through
' TBHApplication.NavigationObjectContainer under "MotorolaDataSend". A 500 ms timer sends it to
' the device and, once the send page is prepared, records the long outgoing items as expected
' echoes. Data coming back from the device is matched against those items in order, which drives
' Progress, the validity flag and the log. Auto-advance only proceeds when both the current page
' and the progress are ready.
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.Windows.Navigation
Imports System.Windows.Media.Imaging
Imports AlteTro.TB.Web.WPF.modWeb
Imports System.IO
Imports WPFSpark
Imports System.Windows
Imports System.Windows.Controls
Imports System.Media
Imports AlteTro.TB.Math
Imports AlteTro.TB.Controls
Imports AlteTro.TB.Serial
Imports System.Threading

Public Class PageMotorola
    Inherits Page
    Implements ITerminalDsp
    Implements System.IDisposable
    Implements INotifyPropertyChanged

    Public Event SendToDevice As ITerminalDsp.SendToDeviceEventHandler Implements ITerminalDsp.SendToDevice
    Public Event SendToUser As ITerminalDsp.SendToUserEventHandler Implements ITerminalDsp.SendToUser
    Public Property SelectionInfo As SelectionInfo Implements ITerminalDsp.SelectionInfo
    Public Property Encoding As System.Text.Encoding Implements ITerminalDsp.Encoding
    Private WithEvents TmrSendToDevice As DispatcherTimer
    Public Property PluginIndex As Integer Implements ITerminalBase.PluginIndex
    ''' <summary>
    ''' Expected echoes in send order: outgoing items whose text is longer than 100 characters,
    ''' collected only while _ComparerLoadFlag is set.
    ''' </summary>
    Private _SendComparerGroup As New List(Of clsQueueItem)
    ''' <summary>
    ''' Index of the next expected item in _SendComparerGroup, which also equals the number of items
    ''' already confirmed by the device.
    ''' </summary>
    Private _SendComparerIndex As Integer
    ''' <summary>
    ''' Set only when the send page is prepared, and cleared again on every Next; while set, each
    ''' send tick adds the outgoing items to the comparer group.
    ''' </summary>
    Private _ComparerLoadFlag As Boolean
    ''' <summary>
    ''' Gates auto-advance; becomes true when Progress reaches 99.999 or when Clear is called.
    ''' </summary>
    Private _IsReady As Boolean = False
    Private WithEvents TmrAutoNextPage As New DispatcherTimer
    Private WithEvents TmrEndIntermediateProgressbar As New DispatcherTimer
    ''' <summary>
    ''' Carries CheckValid, so Success is False if any mismatch was seen after programming was
    ''' prepared.
    ''' </summary>
    Public Event AutoProgressFineshed(ByVal Success As Boolean)
    ''' <summary>
    ''' Created when the send page is first prepared, and released in Dispose.
    ''' </summary>
    Private WithEvents NotifyIcon As System.Windows.Forms.NotifyIcon

#Region "Implement IDisposable"

    Private _Pos As System.Windows.Point
    Private disposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' disposedValue is set even when called with disposing False, so a later Dispose(True) will
    ''' not stop the timers.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If TmrSendToDevice IsNot Nothing Then TmrSendToDevice.Stop()
                TmrAutoNextPage.Stop()
                TmrEndIntermediateProgressbar.Stop()
                If NotifyIcon IsNot Nothing Then NotifyIcon.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "PropertyChanged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

#End Region

    Private _CheckValid As Boolean = False
    Public Property CheckValid As Boolean
        Get
            Return _CheckValid
        End Get
        Set(ByVal value As Boolean)
            ' Returning early on an equal value avoids raising PropertyChanged for no change.
            If _CheckValid = value Then Exit Property
            _CheckValid = value
            RaisePropertyChanged("CheckValid")
        End Set
    End Property
    Private _Progress As Double = 0.0
    Public Property Progress As Double
        Get
            Return _Progress
        End Get
        Set(ByVal value As Double)
            ' Crossing the 99.99 threshold beeps and shows the indeterminate bar only when the
            ' value actually changes, so repeated 100 values do not beep again.
            If _Progress <> value Then
                _Progress = value
                If _Progress > 99.99 Then
                    My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Beep)
                    StartProgressIntermediate()
                End If
                RaisePropertyChanged("Progress")
            End If
            ' Updated on every set, even when the value is unchanged, so a refresh with the same
            ' value still re-evaluates readiness.
            _IsReady = (_Progress >= 99.999)
        End Set
    End Property
    Private Sub StartProgressIntermediate()
        ' Marshalled to the bar's dispatcher so callers on other threads can use it; the 25-second
        ' timer later hides the bar again.
        ProgressBarIntermediate.Dispatcher.BeginInvoke(Sub()
                                                           ProgressBarIntermediate.IsIndeterminate = True
                                                           ProgressBarIntermediate.Visibility = Windows.Visibility.Visible
                                                           TmrEndIntermediateProgressbar.Start()
                                                       End Sub)
    End Sub

    Public ReadOnly Property Icon As System.Windows.Media.ImageSource Implements ITerminalBase.Icon
        Get
            Return New BitmapImage(GetNavigationUri("/Images/motorolalogo.png"))
        End Get
    End Property
    Public ReadOnly Property Grid As System.Windows.Controls.Grid Implements ITerminalBase.Grid
        Get
            Return MainGrid
        End Get
    End Property
    Public ReadOnly Property PublicToolbar As System.Windows.Controls.TabItem Implements ITerminalBase.PublicToolbar
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' A null file returns before Reset, so the wizard is not restarted in that case.
    ''' </summary>
    Public Sub LoadSetting(ByVal fi As IO.FileInfo) Implements ITerminalBase.LoadSetting
        If fi Is Nothing Then Exit Sub
        Dim xml As New clsXmlBuilder
        Dim XmlValue As String = ""
        If xml.ReadSingleValue(fi.FullName, "Motorola", "MotFileReader", "LastFile", XmlValue, "") Then
            AddToDic(TBHApplication.NavigationObjectContainer, "MotFileReaderLastFile", XmlValue)
        End If
        If xml.ReadSingleValue(fi.FullName, "Motorola", "MotFileReader", "AutoStart", XmlValue, "0") Then
            ' Only the exact text "0" disables auto start; any other stored value enables it.
            If XmlValue = "0" Then
                MotWelcome.DoAutoStart = False
            Else
                MotWelcome.DoAutoStart = True
            End If
        End If
        Reset()
    End Sub
    Public ReadOnly Property PluginTitle As String Implements ITerminalDsp.PluginTitle
        Get
            Return "Motorola programmer"
        End Get
    End Property
    ''' <summary>
    ''' Writes the same two keys that LoadSetting reads; LastFile is saved as empty when the
    ''' container has no last file entry.
    ''' </summary>
    Public Sub SaveSetting(ByVal fi As System.IO.FileInfo) Implements ITerminalBase.SaveSetting
        Dim xml As New clsXmlBuilder
        Dim lastTextFile As String = ""
        If TBHApplication.NavigationObjectContainer.ContainsKey("MotFileReaderLastFile") Then
            lastTextFile = TBHApplication.NavigationObjectContainer("MotFileReaderLastFile").ToString
        End If
        xml.Modify(fi.FullName, "Motorola", "MotFileReader", "LastFile", lastTextFile)
        xml.Modify(fi.FullName, "Motorola", "MotFileReader", "AutoStart", IIf(MotWelcome.DoAutoStart, "1", "0").ToString)
    End Sub
    Public Sub Clear() Implements ITerminalDsp.Clear
        _IsReady = True
        ucRemainTimer.Index = 0
        ucRemainTimer.Count = 0
    End Sub
    ''' <summary>
    ''' Ignored until the comparer group has items, that is, until the send page has been prepared
    ''' and the send timer has collected expected data.
    ''' </summary>
    Public Sub OnDataReceivedFromDevice(ByVal sender As System.Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromDevice
        If _SendComparerGroup.Count > 0 Then
            CompareItems(datas)
            UpdateProgress()
        End If
    End Sub
    Public Sub OnDataReceivedFromUser(ByVal sender As System.Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromUser

    End Sub
    Private Sub btnPrevious_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPrevious.Click
        TmrAutoNextPage.Stop()
        Frame1.GoBack()
    End Sub
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNext.Click
        ' Frame1.Source can be relative, as set on Loaded, or carry a ";component/" pack prefix,
        ' so it is reduced to "/Plugins/..." before matching the page cases.
        Dim _urlString As String = Frame1.Source.OriginalString
        Dim _base As String = ";component/"
        If _urlString.Contains(_base) Then
            _urlString = _urlString.Substring(_urlString.IndexOf(_base) + _base.Length)
        End If
        If Not _urlString.StartsWith("/") Then
            _urlString = "/" & _urlString
        End If

        ' Every step starts with the comparer disarmed and CheckValid cleared; only the
        ' erase-settings case turns them back on.
        _ComparerLoadFlag = False
        CheckValid = False

        ProgressRow.Visibility = Windows.Visibility.Hidden
        Select Case _urlString
            Case "/Plugins/Motorola/MotPages/MotWelcome.xaml"
                _urlString = "/Plugins/Motorola/MotPages/MotFileReader.xaml"
            Case "/Plugins/Motorola/MotPages/MotFileReader.xaml"
                ' The send timer is created once and keeps running for the page's lifetime,
                ' sending the shared data every 500 ms whenever it is non-empty.
                If TmrSendToDevice Is Nothing Then
                    TmrSendToDevice = New DispatcherTimer
                    TmrSendToDevice.Interval = TimeSpan.FromMilliseconds(500)
                End If
                TmrSendToDevice.Start()
                _urlString = "/Plugins/Motorola/MotPages/MotEraseSettings.xaml"
            Case "/Plugins/Motorola/MotPages/MotEraseSettings.xaml"
                _urlString = "/Plugins/Motorola/MotPages/MotSendToDevice.xaml"
                ' Preparing the send page empties the comparer, so the logged item count and the
                ' remaining-timer count are 0 here; the group fills on the following send ticks.
                _SendComparerIndex = 0
                _SendComparerGroup.Clear()
                _ComparerLoadFlag = True
                CheckValid = True
                ProgressRow.Visibility = Windows.Visibility.Visible
                txtLogComparer.Text = ""
                LogComparer("Programming prepared. " & Now.ToString)
                LogComparer("Itemcount: " & _SendComparerGroup.Count.ToString & ", Ready!")
                ucRemainTimer.Count = _SendComparerGroup.Count
                If NotifyIcon Is Nothing Then
                    NotifyIcon = New System.Windows.Forms.NotifyIcon
                    ' The progress grid is detached from its parent only on the first pass, while
                    ' NotifyIcon is still Nothing, and is bound to this page so it can show
                    ' Progress.
                    Dim parentGrid = CType(ProgressGridChild.Parent, System.Windows.Controls.Grid)
                    parentGrid.Children.Remove(ProgressGridChild)
                    ProgressGridChild.DataContext = Me
                Else

                End If
            Case "/Plugins/Motorola/MotPages/MotSendToDevice.xaml"
                _urlString = "/Plugins/Motorola/MotPages/MotGraphic.xaml"
            Case "/Plugins/Motorola/MotPages/MotGraphic.xaml"
                ' The graphic page is the last step, so Next reloads it rather than moving on.
                _urlString = "/Plugins/Motorola/MotPages/MotGraphic.xaml"
        End Select
        ' The auto timer is restarted after navigation so the new page gets a full three seconds
        ' before the next check.
        TmrAutoNextPage.Stop()
        Frame1.Source = GetNavigationUri(_urlString)
        TmrAutoNextPage.Start()
    End Sub
    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnReset.Click
        Reset()
    End Sub
    Private Sub Reset()
        ' Resets the shared send data to an empty queue and clears the "Motorola" entry, adding
        ' both keys when "Motorola" is absent.
        If TBHApplication.NavigationObjectContainer.ContainsKey("Motorola") Then
            TBHApplication.NavigationObjectContainer("MotorolaDataSend") = New clsQueueItems
            TBHApplication.NavigationObjectContainer("Motorola") = Nothing
        Else
            TBHApplication.NavigationObjectContainer.Add("MotorolaDataSend", New clsQueueItems)
            TBHApplication.NavigationObjectContainer.Add("Motorola", Nothing)
        End If
        ' Loading the welcome page is deferred to a below-normal background thread, which then
        ' marshals the navigation back to the dispatcher.
        Dim _loadData As New ThreadStart(AddressOf LoadWelcome)
        Dim _thread As New Thread(_loadData)
        _thread.Priority = ThreadPriority.BelowNormal
        _thread.Start()
        btnReset.IsEnabled = False
        ProgressRow.Visibility = Windows.Visibility.Hidden
        TmrAutoNextPage.Start()
        StartProgressIntermediate()
    End Sub
    Private Sub LoadWelcome()
        ' The 100 ms pause lets Reset finish its UI updates before the frame navigates.
        Thread.Sleep(100)
        Me.Dispatcher.BeginInvoke(Sub()
                                      Frame1.Source = GetNavigationUri("/Plugins/Motorola/MotPages/MotWelcome.xaml")
                                  End Sub)
    End Sub
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        TmrAutoNextPage.Interval = TimeSpan.FromSeconds(3)
        ' The indeterminate progress bar stays visible for at most 25 seconds after it is started.
        TmrEndIntermediateProgressbar.Interval = TimeSpan.FromSeconds(25)
        Reset()
    End Sub
    Private Sub TmrSendToDevice_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrSendToDevice.Tick
        Dim tmp As Object = Nothing
        tmp = TBHApplication.NavigationObjectContainer("MotorolaDataSend")
        Dim navData As clsQueueItems = CType(TBHApplication.NavigationObjectContainer("MotorolaDataSend"), clsQueueItems)
        If navData.Count > 0 Then
            ' Each tick while armed appends the long outgoing items again and restarts the
            ' remaining timer one second in the past.
            If _ComparerLoadFlag Then
                For Each q As clsQueueItem In navData.GetAllItems(InOutEnum.ToDevice, False)
                    If q.Text.Length > 100 Then
                        _SendComparerGroup.Add(q)
                    End If
                Next
                ucRemainTimer.StartDate = Now.AddSeconds(-1)
            End If
            ' The whole queue is sent on every tick, not only the newly added items.
            RaiseEvent SendToDevice(Me, navData)
        Else

        End If
        UpdateProgress()
    End Sub
    Private Sub LogComparer(ByVal value As String)
        txtLogComparer.Dispatcher.BeginInvoke(Sub()
                                                  txtLogComparer.AppendText(value & vbNewLine)
                                                  txtLogComparer.ScrollToEnd()
                                              End Sub)
    End Sub
    Private Sub CompareItems(ByVal items As clsQueueItems)
        If Not _CheckValid Then
        End If
        ' Only the first received item supplies the encoding and the two log lines; the loop then
        ' checks every received item in turn.
        Dim v = items.GetAllItems(InOutEnum.FromDevice, False)
        If v.Count = 0 OrElse _SendComparerIndex >= _SendComparerGroup.Count Then Exit Sub
        _SendComparerGroup(_SendComparerIndex).Encoding = v(0).Encoding
        LogComparer("Waiting for item " & _SendComparerIndex.ToString("000") & ": " & ucRtb.StringNormalized(_SendComparerGroup(_SendComparerIndex).Text))
        LogComparer("Received from COM:    " & ucRtb.StringNormalized(v(0).Text))
        For i As Integer = 0 To v.Count - 1
            If _SendComparerIndex >= _SendComparerGroup.Count Then Exit For
            ' Received items of 100 characters or fewer are skipped, mirroring the length filter
            ' used when the expected items were collected.
            If v(i).Value.Length > 100 Then
                _SendComparerGroup(_SendComparerIndex).Encoding = v(i).Encoding
                ' A match needs the received text to start with the expected text, so extra
                ' trailing characters are accepted.
                If v(i).Text.StartsWith(_SendComparerGroup(_SendComparerIndex).Text) Then
                    _SendComparerIndex += 1
                    LogComparer("Item " & _SendComparerIndex.ToString & ": VALID")
                Else
                    ' On a mismatch the index does not advance, so the same item is expected again
                    ' on the next reception; CheckValid is cleared and the warning sounds only on
                    ' the first mismatch.
                    LogComparer("Item " & _SendComparerIndex.ToString & ": #ERROR > MISMATCH")
                    If CheckValid Then
                        CheckValid = False
                        My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Exclamation)
                    End If
                    Exit For
                End If
            End If
        Next
        ucRemainTimer.Count = _SendComparerGroup.Count
        ucRemainTimer.Index = _SendComparerIndex
    End Sub
    Private Sub UpdateProgress()
        ' Both terms have 1 added so an empty group gives 100 and a pending one does not reach it.
        ' For example, 4 expected items with 2 confirmed gives 3/5*100 = 60, and all 4 confirmed
        ' gives 100.
        Progress = myTrim((_SendComparerIndex + 1) / (_SendComparerGroup.Count - 0 + 1) * 100, 0, 100)
    End Sub

    Private Sub Frame1_Navigated(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigationEventArgs) Handles Frame1.Navigated
        ' Next is disabled on the final graphic page, and Reset is disabled on the welcome page.
        btnNext.IsEnabled = Not e.Uri.OriginalString.Contains("MotGraphic")
        btnReset.IsEnabled = Not e.Uri.OriginalString.Contains("Welcome")
        If e.Uri.OriginalString.Contains("FileReader") Then
            TmrAutoNextPage.Start()
        End If
    End Sub

    Private Sub PageMotorola_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ' Loading uses a relative URI, which is one of the two source forms that the Next logic
        ' normalises.
        Frame1.Source = New Uri("Plugins/Motorola/MotPages/MotWelcome.xaml", UriKind.Relative)
    End Sub

    Private Sub TmrAutoNextPage_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrAutoNextPage.Tick
        ' With auto start off, the timer keeps ticking but does nothing, and navigation is left to
        ' the buttons.
        If Not MotWelcome.DoAutoStart Then Exit Sub
        ' Reduced to "/Plugins/..." as in btnNext: pack URI prefix stripped, leading slash added.
        Dim _urlString As String = Frame1.Source.OriginalString
        Dim _base As String = ";component/"
        If _urlString.Contains(_base) Then _urlString = _urlString.Substring(_urlString.IndexOf(_base) + _base.Length)
        If Not _urlString.StartsWith("/") Then
            _urlString = "/" & _urlString
        End If
        Dim ActiveWindowReady As Boolean = False
        ' Progress is refreshed on every tick, so _IsReady reflects the latest comparer state
        ' before it is checked below.
        UpdateProgress()
        Select Case _urlString
            Case "/Plugins/Motorola/MotPages/MotWelcome.xaml"
                If MotWelcome.IsReady Then
                    ActiveWindowReady = True
                End If
            Case "/Plugins/Motorola/MotPages/MotFileReader.xaml"
                If MotFileReader.IsReady Then
                    ActiveWindowReady = True
                End If
            Case "/Plugins/Motorola/MotPages/MotEraseSettings.xaml"

                If MotEraseSettings.IsReady Then
                    ActiveWindowReady = True
                End If
            Case "/Plugins/Motorola/MotPages/MotSendToDevice.xaml"
                If MotSendToDevice.IsReady Then
                    ActiveWindowReady = True
                End If
            Case "/Plugins/Motorola/MotPages/MotGraphic.xaml"
                If MotGraphic.IsReady Then
                    ' On the last page this fires once, and the auto-advance timer is stopped.
                    TmrAutoNextPage.Stop()
                    RaiseEvent AutoProgressFineshed(CheckValid)

                End If
        End Select
        ' Even a ready page is not advanced until the progress has reached completion, which holds
        ' the send page until every expected item has been confirmed.
        If Not _IsReady Then
            ActiveWindowReady = False
        End If
        If ActiveWindowReady Then
            ' Advancing reuses the Next button handler, so auto and manual navigation share the
            ' same step logic.
            btnNext_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub TmrEndIntermediateProgressbar_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrEndIntermediateProgressbar.Tick
        ' A one-shot timer: it stops itself and hides the indeterminate bar that
        ' StartProgressIntermediate showed.
        TmrEndIntermediateProgressbar.Stop()
        ProgressBarIntermediate.IsIndeterminate = False
        ProgressBarIntermediate.Visibility = Windows.Visibility.Hidden
    End Sub
End Class
