' Shows a terminal's traffic as a stream of colored data items in a panel, and turns keyboard,
' clipboard and menu input into SendToDevice events. Incoming batches arrive through AppendData or
' the OnDataReceived handlers and are marshalled to the dispatcher thread. They are split so each
' line feed and carriage return becomes its own item, then inserted in timestamp order before the
' panel's last child, which the loops skip and Clear leaves in place. Device line feeds add
' full-width break items, and device carriage returns set a marker so the next shown item first
' removes everything after it. History trimming, search highlighting, cursor blinking and a
' delayed scroll to the end follow each batch, and selection works by timestamp range.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.IO
Imports AlteTro.TB.Math
Imports AlteTro.TB.String

''' <summary>
''' PanelControl1's children are ucColoredDataItem entries plus one trailing child. That is why most
''' loops start at Children.Count - 2 and why inserts go to index Count - 1.
''' </summary>
Public Class ucRtbCalrarel
    Implements AlteTro.ITerminalDsp

    ''' <summary>
    ''' One-shot timer: AppendStringAsync enables it, and its first tick stops it, so each burst of
    ''' data leads to only one scroll.
    ''' </summary>
    Private WithEvents _TimerScrollToEnd As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Created on the first IsOverflow change; its tick resets the flag to False after 5 seconds.
    ''' </summary>
    Private WithEvents _TimerOverflowRemover As DispatcherTimer
    ''' <summary>
    ''' Its Tag holds "ON" or "OFF" and decides the cursor rectangle's opacity; the tick alternates
    ''' its interval between 600 and 400 ms.
    ''' </summary>
    Private WithEvents _TimerBlinkCursor As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Set and cleared by the preview key handlers, so PreviewKeyDown can detect Ctrl combinations
    ''' with either Ctrl key.
    ''' </summary>
    Private CtrlPressedLeft As Boolean
    Private CtrlPressedRight As Boolean
    ''' <summary>
    ''' Running total of the normalized text length of the shown items. Each insert adds to it, each
    ''' removal path subtracts, and Clear resets it to 0; it feeds SelectionInfo's indexes.
    ''' </summary>
    Private _CharCounter As Integer
    ''' <summary>
    ''' Overwrite marker set by RemoveLastRowForCarrageReturn. While it is set, the next shown item
    ''' first removes every item after it.
    ''' </summary>
    Private LineFeedItem As ucColoredDataItem
    ''' <summary>
    ''' Mirrors chkLineBreakAfterInOut and is read by DisplayOnScreen.
    ''' </summary>
    Private _LineBreakAfterInOut As Boolean

    Public Event SendToDevice As ITerminalDsp.SendToDeviceEventHandler Implements ITerminalDsp.SendToDevice
    Public Event SendToUser As ITerminalDsp.SendToUserEventHandler Implements ITerminalDsp.SendToUser

    Public Property SelectionInfo As SelectionInfo Implements ITerminalDsp.SelectionInfo
    Public Property Encoding As System.Text.Encoding Implements ITerminalDsp.Encoding


    Public Property PluginIndex As Integer Implements ITerminalBase.PluginIndex


    ''' <summary>
    ''' The default of 14 matches the entry the constructor selects in cmbFontSize.
    ''' </summary>
    Public Shared ReadOnly FontSizeItemsProperty As DependencyProperty = DependencyProperty.Register("FontSizeItems", GetType(Double), GetType(ucRtbCalrarel), New FrameworkPropertyMetadata(14R, New PropertyChangedCallback(AddressOf OnFontSizeItemsChanged)))
    Public Property FontSizeItems() As Double
        Get
            Return CDbl(GetValue(FontSizeItemsProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(FontSizeItemsProperty, value)
        End Set
    End Property
    Private Shared Sub OnFontSizeItemsChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim source As ucRtbCalrarel = DirectCast(d, ucRtbCalrarel)
        Dim oldFontSizeItems As Double = CDbl(e.OldValue)
        Dim newFontSizeItems As Double = source.FontSizeItems
        source.OnFontSizeItemsChanged(oldFontSizeItems, newFontSizeItems)
    End Sub
    ''' <summary>
    ''' Resizes only the items already in the panel. Items appended later take TextSize instead, so
    ''' the two properties can give items different sizes.
    ''' </summary>
    Protected Overridable Sub OnFontSizeItemsChanged(ByVal oldFontSizeItems As Double, ByVal newFontSizeItems As Double)
        Dim child As FrameworkElement
        For Each child In PanelControl1.Children
            If TypeOf child Is ucColoredDataItem Then
                Dim item As ucColoredDataItem = DirectCast(child, ucColoredDataItem)
                item.FontSize = newFontSizeItems
            End If
        Next
    End Sub

    ReadOnly Property Icon As ImageSource Implements ITerminalBase.Icon
        Get
            Return New BitmapImage(TB.Web.WPF.modWeb.GetNavigationUri("/Images/AlteTro1.png"))
        End Get
    End Property
    ReadOnly Property Grid As Grid Implements ITerminalBase.Grid
        Get
            Return Nothing
        End Get
    End Property
    ReadOnly Property PublicToolbar As TabItem Implements ITerminalBase.PublicToolbar
        Get
            Return PublicToolbarTab
        End Get
    End Property
    ReadOnly Property PluginTitle As String Implements ITerminalBase.PluginTitle
        Get
            Return "Terminal"
        End Get
    End Property

    ''' <summary>
    ''' Any change starts the clearing timer, so a True value lasts at most about 5 seconds.
    ''' </summary>
    Public Shared ReadOnly IsOverflowProperty As DependencyProperty = DependencyProperty.Register("IsOverflow", GetType(Boolean), GetType(ucRtbCalrarel), New FrameworkPropertyMetadata(False, New PropertyChangedCallback(AddressOf OnIsOverflowChanged)))
    Public Property IsOverflow() As Boolean
        Get
            Return CBool(GetValue(IsOverflowProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsOverflowProperty, value)
        End Set
    End Property
    Private Shared Sub OnIsOverflowChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim source As ucRtbCalrarel = DirectCast(d, ucRtbCalrarel)
        Dim oldIsOverflow As Boolean = CBool(e.OldValue)
        Dim newIsOverflow As Boolean = source.IsOverflow
        source.OnIsOverflowChanged(oldIsOverflow, newIsOverflow)
    End Sub
    Private Sub _TimerOverflowRemover_Tick(sender As Object, e As EventArgs) Handles _TimerOverflowRemover.Tick
        IsOverflow = False
        _TimerOverflowRemover.Stop()
    End Sub
    ''' <summary>
    ''' Every change restarts the 5 s timer, including the False written by the tick. Worked case:
    ''' set True at 0 s; the tick at 5 s writes False, which restarts the timer; at 10 s the tick
    ''' writes False again, which raises no callback, and the timer stops. Setting True while the
    ''' flag is already True raises no callback, so the flag clears 5 s after it first turned True.
    ''' </summary>
    Protected Overridable Sub OnIsOverflowChanged(ByVal oldIsOverflow As Boolean, ByVal newIsOverflow As Boolean)
        If _TimerOverflowRemover Is Nothing Then
            _TimerOverflowRemover = New DispatcherTimer
            _TimerOverflowRemover.Interval = TimeSpan.FromMilliseconds(5000R)
        End If
        _TimerOverflowRemover.Stop()
        _TimerOverflowRemover.Start()

    End Sub

    ''' <summary>
    ''' Font size given to each newly appended item.
    ''' </summary>
    Public Shared ReadOnly TextSizeProperty As DependencyProperty = DependencyProperty.Register("TextSize", GetType(Double), GetType(ucRtbCalrarel), New FrameworkPropertyMetadata(12R))
    Public Property TextSize() As Double
        Get
            Return CDbl(GetValue(TextSizeProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(TextSizeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' When True, every key takes the key-code path in PreviewKeyDown, and control text from text
    ''' input is sent as well.
    ''' </summary>
    Public Shared ReadOnly UseControlCharactersProperty As DependencyProperty = DependencyProperty.Register("UseControlCharacters", GetType(Boolean), GetType(ucRtbCalrarel), New FrameworkPropertyMetadata(False))
    Public Property UseControlCharacters() As Boolean
        Get
            Return CBool(GetValue(UseControlCharactersProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(UseControlCharactersProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Plain copy of the Active property. Dependency properties can only be read on the dispatcher
    ''' thread, and AppendData and AppendLineBreak test this field before they marshal.
    ''' </summary>
    Private _Active As Boolean
    Public Shared ReadOnly ActiveProperty As DependencyProperty = DependencyProperty.Register("Active", GetType(Boolean), GetType(ucRtbCalrarel), New FrameworkPropertyMetadata(False, New PropertyChangedCallback(AddressOf OnActiveChanged)))
    Public Property Active() As Boolean
        Get
            Return CBool(GetValue(ActiveProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ActiveProperty, value)
        End Set
    End Property
    Private Shared Sub OnActiveChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim source As ucRtbCalrarel = DirectCast(d, ucRtbCalrarel)
        Dim oldActive As Boolean = CBool(e.OldValue)
        Dim newActive As Boolean = source.Active
        source.OnActiveChanged(oldActive, newActive)
    End Sub
    Protected Overridable Sub OnActiveChanged(ByVal oldActive As Boolean, ByVal newActive As Boolean)
        _Active = newActive

    End Sub

    ''' <summary>
    ''' When False, device line feeds and carriage returns still change the layout but are not shown
    ''' as items. Line feeds and carriage returns from other directions are never shown.
    ''' </summary>
    Public Shared ReadOnly ReadWriteReturnProperty As DependencyProperty = DependencyProperty.Register("ReadWriteReturn", GetType(Boolean), GetType(ucRtbCalrarel), New FrameworkPropertyMetadata(True))
    Public Property ReadWriteReturn() As Boolean
        Get
            Return CBool(GetValue(ReadWriteReturnProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ReadWriteReturnProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AutoLineBreakProperty As DependencyProperty = DependencyProperty.Register("AutoLineBreak", GetType(Boolean), GetType(ucRtbCalrarel), New FrameworkPropertyMetadata(True, New PropertyChangedCallback(AddressOf OnAutoLineBreakChanged)))
    Public Property AutoLineBreak() As Boolean
        Get
            Return CBool(GetValue(AutoLineBreakProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(AutoLineBreakProperty, value)
        End Set
    End Property
    Private Shared Sub OnAutoLineBreakChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim source As ucRtbCalrarel = DirectCast(d, ucRtbCalrarel)
        Dim oldAutoLineBreak As Boolean = CBool(e.OldValue)
        Dim newAutoLineBreak As Boolean = source.AutoLineBreak
        source.OnAutoLineBreakChanged(oldAutoLineBreak, newAutoLineBreak)
    End Sub
    ''' <summary>
    ''' Disabled limits the content to the viewport's width, so the panel has to fit within it.
    ''' Visible lets the content measure wider and scroll sideways.
    ''' </summary>
    Protected Overridable Sub OnAutoLineBreakChanged(ByVal oldAutoLineBreak As Boolean, ByVal newAutoLineBreak As Boolean)
        If newAutoLineBreak = False Then
            ScrollViewer1.HorizontalScrollBarVisibility = Controls.ScrollBarVisibility.Visible
        Else
            ScrollViewer1.HorizontalScrollBarVisibility = Controls.ScrollBarVisibility.Disabled
        End If
    End Sub

    ''' <summary>
    ''' Collects the Data of each item in panel order, which is timestamp order; SaveSetting saves
    ''' this list.
    ''' </summary>
    Public Function GetItems() As clsQueueItems
        Dim Retval As New clsQueueItems
        Dim child As System.Windows.FrameworkElement
        For Each child In PanelControl1.Children
            If TypeOf child Is ucColoredDataItem Then
                Dim item As ucColoredDataItem = DirectCast(child, ucColoredDataItem)
                Retval.Add(item.Data)
            End If
        Next
        Return Retval
    End Function
    ''' <summary>
    ''' Upper bound on the number of panel children, trailing child included. It is enforced only at
    ''' the end of AppendStringAsync.
    ''' </summary>
    Public Shared ReadOnly HistoryDepthProperty As Windows.DependencyProperty = Windows.DependencyProperty.Register("HistoryDepth", GetType(Integer), GetType(ucRtbCalrarel), New Windows.FrameworkPropertyMetadata(999999))
    Public Property HistoryDepth() As Integer
        Get
            Return CInt(GetValue(HistoryDepthProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(HistoryDepthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Drops the whole batch while inactive. Off the dispatcher thread, the items go into a new
    ''' collection that is queued with BeginInvoke, so the caller does not wait. On the dispatcher
    ''' thread they are appended at once.
    ''' </summary>
    Public Sub AppendData(ByVal Datas As clsQueueItems)
        If _Active = False Then Exit Sub

        If Not Me.Dispatcher.CheckAccess Then
            Dim d As New DatasDelegate(AddressOf AppendStringAsync)
            Dim L As New clsQueueItems
            L.AddRange(Datas.GetAllItems(InOutEnum.Unknown, False).ToArray)
            Me.Dispatcher.BeginInvoke(d, L)
        Else
            AppendStringAsync(Datas)
        End If

    End Sub
    ''' <summary>
    ''' Timestamp of the item where the last selection began; it holds Date.Now until the first
    ''' press.
    ''' </summary>
    Private _SelectionStart As Date = Date.Now
    ''' <summary>
    ''' Search terms for slots 1 to 3; they are applied to all items again after each append.
    ''' </summary>
    Dim _LastSearchValue1 As String = ""
    Dim _LastSearchValue2 As String = ""
    Dim _LastSearchValue3 As String = ""

    Private _Focused As Boolean
    ''' <summary>
    ''' Set on panel mouse-down and cleared by any item's SelectionRequest. If it is still set at
    ''' mouse-up, the click hit empty space and all selection is cleared.
    ''' </summary>
    Private _CheckForEmptyRegionClick As Boolean

    ''' <summary>
    ''' Selection works on DateOfEntry, not on panel positions. A start request records a timestamp,
    ''' and an end request marks the range between that timestamp and the sender's.
    ''' </summary>
    Private Sub SelectionRequest(sender As ucColoredDataItem, AsEnd As Boolean)
        _CheckForEmptyRegionClick = False
        If AsEnd = False Then
            _SelectionStart = sender.Data.DateOfEntry
        Else
            Dim SelStart As Date = _SelectionStart
            Dim SelEnd As Date

            If sender IsNot Nothing Then SelEnd = sender.Data.DateOfEntry
            If SelStart > SelEnd Then
                Swap(SelStart, SelEnd)
            End If
            ' Items whose timestamp lies in the inclusive range are selected and all others
            ' deselected; the trailing child is skipped. Pieces split from one item share its
            ' timestamp, so they are selected together. A Nothing sender deselects everything.
            For I As Integer = PanelControl1.Children.Count - 1 - 1 To 0 Step -1
                Dim item As ucColoredDataItem = DirectCast(PanelControl1.Children(I), ucColoredDataItem)
                If sender Is Nothing OrElse (item.Data.DateOfEntry < SelStart Or item.Data.DateOfEntry > SelEnd) Then
                    item.IsSelected = False
                Else
                    item.IsSelected = True
                End If

            Next
        End If
    End Sub
    ''' <summary>
    ''' Splits items at each occurrence of CharSplit so the separator becomes its own item, and
    ''' returns True if any item contained it. Example with vbLf: "AB"+LF+"C" becomes "AB", LF, "C".
    ''' An item whose whole text is one character is left alone, so a lone separator is not split
    ''' again.
    ''' </summary>
    Private Function SplitAtChar(ByRef L As Collections.Generic.List(Of clsQueueItem), CharSplit As String) As Boolean
        Dim C As clsQueueItem
        Dim i As Integer
        Dim Retval As Boolean = False
        Do While i <= L.Count - 1
            C = L(i)
            Dim txt As String = C.Text
            Dim Index As Integer = txt.IndexOf(CharSplit)
            If Index > -1 Then
                Retval = True
                If txt.Length > 1 Then
                    ' The pieces are inserted at i in reverse order (tail, separator, head), which
                    ' leaves head, separator, tail. i then advances one place, so the
                    ' one-character separator is passed over and the tail is examined again,
                    ' splitting any further occurrences.
                    L.RemoveAt(i)
                    If txt.Substring(Index + CharSplit.Length).Length > 0 Then
                        Dim item As New clsQueueItem
                        item.FromString(txt.Substring(Index + CharSplit.Length), C.Encoding)
                        item.Direction = C.Direction
                        item.DateOfEntry = C.DateOfEntry
                        ' Each piece keeps the original's direction and timestamp, and its
                        ' selection changes are linked both ways with the original item.
                        AddHandler C.SelectionChanged, AddressOf item.OnSelectionChanged
                        AddHandler item.SelectionChanged, AddressOf C.OnSelectionChanged
                        L.Insert(i, item)
                    End If
                    If txt.Substring(Index).Length > 0 Then
                        Dim item As New clsQueueItem
                        item.FromString(txt.Substring(Index, CharSplit.Length), C.Encoding)
                        item.Direction = C.Direction
                        item.DateOfEntry = C.DateOfEntry
                        AddHandler C.SelectionChanged, AddressOf item.OnSelectionChanged
                        AddHandler item.SelectionChanged, AddressOf C.OnSelectionChanged
                        L.Insert(i, item)
                    End If
                    If txt.Substring(0, Index).Length > 0 Then
                        Dim item As New clsQueueItem
                        item.FromString(txt.Substring(0, Index), C.Encoding)
                        item.Direction = C.Direction
                        item.DateOfEntry = C.DateOfEntry
                        AddHandler C.SelectionChanged, AddressOf item.OnSelectionChanged
                        AddHandler item.SelectionChanged, AddressOf C.OnSelectionChanged
                        L.Insert(i, item)
                    End If
                End If
            End If
            i += 1
        Loop
        Return Retval
    End Function
    ''' <summary>
    ''' Reads Item_0, Item_1 and so on, and stops at the first missing or empty value, which is the
    ''' terminator SaveSetting writes. Each value is decoded before parsing, the inverse of
    ''' SaveSetting's encoding. The items are appended directly, without AppendData's Active check
    ''' or thread marshalling.
    ''' </summary>
    Public Sub LoadSetting(fi As System.IO.FileInfo) Implements ITerminalBase.LoadSetting
        If fi Is Nothing Then Exit Sub
        Dim xml As New clsXmlBuilder
        Dim Datas As New clsQueueItems
        Me.Clear()
        Dim i As Integer = 0
        Dim s As String
        For i = 0 To 9999
            s = ""
            If xml.ReadSingleValue(fi.FullName, "Data", "ucRtbT", "Item_" & i.ToString, s, "") Then
                If String.IsNullOrEmpty(s) = False Then
                    Dim D As New clsQueueItem
                    s = modString.TB_Decode(s, 2)
                    D.FromString(s)
                    Datas.Add(D)
                Else
                    Exit For
                End If
            Else
                Exit For
            End If
        Next
        Me.AppendStringAsync(Datas)
    End Sub
    ''' <summary>
    ''' Writes each item in display order as an encoded Item_n value. For a .bak file it stops after
    ''' 21 items: once Item_20 is written, i is 21 and the loop exits.
    ''' </summary>
    Public Sub SaveSetting(fi As System.IO.FileInfo) Implements ITerminalBase.SaveSetting
        Dim xml As New clsXmlBuilder
        Dim i As Integer = 0
        For Each item As clsQueueItem In Me.GetItems.GetAllItems(InOutEnum.Unknown, False)

            Dim s As String = item.ToString
            s = modString.TB_Encode(s, 2)
            xml.Modify(fi.FullName, "Data", "ucRtbT", "Item_" & i.ToString, s)
            i += 1
            If fi.Extension = ".bak" And i > 20 Then
                Exit For
            End If
        Next
        ' This empty entry after the last item marks the end for LoadSetting. Entries left beyond
        ' it from an earlier, longer save stay in the file but are never read.
        xml.Modify(fi.FullName, "Data", "ucRtbT", "Item_" & i.ToString, "")
    End Sub
    Private Delegate Sub DatasDelegate(ByVal data As clsQueueItems)
    ''' <summary>
    ''' Must run on the dispatcher thread. Items are split at LF first and then at CR, so a CR LF
    ''' pair ends up as two one-character items.
    ''' </summary>
    Public Sub AppendStringAsync(ByVal Datas As clsQueueItems)
        Dim L As Collections.Generic.List(Of clsQueueItem) = Datas.GetAllItems(InOutEnum.Unknown, False)
        Dim b As Boolean
        b = SplitAtChar(L, vbLf)
        b = SplitAtChar(L, vbCr)
        For Each item As clsQueueItem In L

            Dim result As Boolean = True
            ' A device LF adds a full-width break. If a carriage-return marker is pending, the
            ' marker moves to that new break, so nothing already on screen is overwritten.
            If item.Text = vbLf Then
                If item.Direction = InOutEnum.FromDevice Then
                    AppendLineBreak()
                    If LineFeedItem IsNot Nothing Then RemoveLastRowForCarrageReturn()
                    If ReadWriteReturn = False Then result = False
                Else
                    result = False
                End If

            ElseIf item.Text = vbCr Then
                If item.Direction = InOutEnum.FromDevice Then
                    RemoveLastRowForCarrageReturn()
                    If ReadWriteReturn = False Then result = False
                Else
                    result = False
                End If
            End If
            If result Then
                ' Applies a pending carriage return before the new item is placed.
                CleanLineFeedItems()
                Dim newitem As New ucColoredDataItem
                AddHandler newitem.SelectionRequest, AddressOf SelectionRequest
                newitem.Data = item
                newitem.FontSize = TextSize
                _CharCounter += ucRtb.StringNormalized(newitem.Text, False, True).Length

                If SelectionInfo Is Nothing Then SelectionInfo = New SelectionInfo
                ' Both indexes point at the end of all shown text, which gives an empty selection
                ' after the newest item.
                SelectionInfo.StartIndex = _CharCounter
                SelectionInfo.EndIndex = _CharCounter
                Dim I As Integer = -1

                ' Finds the newest item whose timestamp is not later than the new one and inserts
                ' just after it, so out-of-order data lands in time order and equal timestamps
                ' keep arrival order. If no such item exists, including when the panel is empty,
                ' the item goes just before the trailing child.
                For k As Integer = PanelControl1.Children.Count - 1 - 1 To 0 Step -1
                    Dim arg As ucColoredDataItem = PanelControl1.Children(k)
                    If arg.Data.DateOfEntry <= item.DateOfEntry Then
                        I = k + 1
                        Exit For
                    End If
                Next
                If I < 0 Then
                    I = PanelControl1.Children.Count() - 1
                End If
                PanelControl1.Children.Insert(I, newitem)

            End If
        Next

        ' Removes the oldest children until the count is below HistoryDepth. Because the trailing
        ' child counts too, HistoryDepth - 2 items remain: with 300, 298 items are kept.
        Do While PanelControl1.Children.Count >= HistoryDepth
            Dim arg As ucColoredDataItem = PanelControl1.Children(0)
            RemoveHandler arg.SelectionRequest, AddressOf SelectionRequest
            _CharCounter -= ucRtb.StringNormalized(arg.Text, False, True).Length
            PanelControl1.Children.RemoveAt(0)
        Loop

        ' Shows the cursor at full opacity right after data arrives. The blink interval is not
        ' reset, so this ON phase can be shorter than 600 ms.
        _TimerBlinkCursor.Tag = "ON"
        UpdateBlinkRectangle()

        ' Enabling a timer that is already running does nothing, so the scroll fires 2 s after the
        ' first append of a burst, not after the last.
        If _TimerScrollToEnd.IsEnabled = False Then _TimerScrollToEnd.IsEnabled = True
        SetSearch()
    End Sub

    ''' <summary>
    ''' Removes each item after the marker, walking back to the marker but not including it, and
    ''' keeps _CharCounter in step. It then clears the marker, so the overwrite happens once.
    ''' </summary>
    Private Sub CleanLineFeedItems()
        If LineFeedItem Is Nothing Then Exit Sub
        For k As Integer = PanelControl1.Children.Count - 1 - 1 To 0 Step -1
            Dim arg As ucColoredDataItem = DirectCast(PanelControl1.Children(k), ucColoredDataItem)
            If arg Is LineFeedItem Then Exit For
            RemoveHandler arg.SelectionRequest, AddressOf SelectionRequest
            _CharCounter -= ucRtb.StringNormalized(arg.Text, False, True).Length
            PanelControl1.Children.Remove(arg)
        Next
        LineFeedItem = Nothing
    End Sub
    ''' <summary>
    ''' Removes items from Index up to the one before the trailing child; a negative Index counts as
    ''' 0.
    ''' </summary>
    Private Sub CleanItemsAfterPosition(Index As Integer)
        Index = Math.Max(0, Index)
        For k As Integer = PanelControl1.Children.Count - 1 - 1 To Index Step -1
            Dim arg As ucColoredDataItem = DirectCast(PanelControl1.Children(k), ucColoredDataItem)
            RemoveHandler arg.SelectionRequest, AddressOf SelectionRequest
            _CharCounter -= ucRtb.StringNormalized(arg.Text, False, True).Length
            PanelControl1.Children.Remove(arg)
        Next
    End Sub

    ''' <summary>
    ''' Makes the newest item holding a line feed or carriage return the overwrite marker. If none
    ''' is found, or the panel holds only the cursor, a zero-size carriage-return item is
    ''' inserted at index 0 to act as the marker.
    ''' </summary>
    Private Sub RemoveLastRowForCarrageReturn()
        Dim k As Integer
        Dim Boundry As Integer = -1
        For k = PanelControl1.Children.Count - 1 - 1 - 0 To 0 Step -1
            Dim arg As ucColoredDataItem = DirectCast(PanelControl1.Children(k), ucColoredDataItem)
            Dim D As clsQueueItem = arg.Data
            If arg.Data.Text.Contains(vbLf) Or arg.Data.Text.Contains(vbCr) Or arg.Data.Text.Contains(vbLf) Or arg.Data.Text.Contains(vbCr.ToString) Then
                Boundry = k
                Exit For
            End If
        Next
        If Boundry < 0 Then
            ' Zero-size so the marker takes no room on screen; its selection handler is attached
            ' like any other item's.
            Dim CarrageReturn As New ucColoredDataItem
            CarrageReturn.Text = vbCr
            CarrageReturn.Data = New clsQueueItem
            CarrageReturn.Data.FromString(vbCr, System.Text.Encoding.Default)
            CarrageReturn.Direction = InOutEnum.FromDevice
            CarrageReturn.Width = 0
            CarrageReturn.Height = 0
            AddHandler CarrageReturn.SelectionRequest, AddressOf SelectionRequest
            PanelControl1.Children.Insert(0, CarrageReturn)
            Boundry = 0
        End If
        LineFeedItem = PanelControl1.Children(Boundry)
    End Sub
    ''' <summary>
    ''' Inserts a line-break item before the trailing child. Unlike AppendData, a call from another
    ''' thread blocks until the dispatcher has run it.
    ''' </summary>
    Public Sub AppendLineBreak()
        Dim W As Double
        If _Active = False Then Exit Sub
        If Not Me.Dispatcher.CheckAccess Then
            Dim d As New NoArgDelegate(AddressOf AppendLineBreak)
            Me.Dispatcher.Invoke(d)
        Else
            ' A width of 99999 is wider than any row, so the break fills the rest of the current
            ' row and later items start on a new one.
            W = 99999.0
            Dim NewLine As New ucColoredDataItem
            NewLine.Text = vbLf
            NewLine.Data = New clsQueueItem
            NewLine.Data.FromString(vbLf, System.Text.Encoding.Default)

            NewLine.Direction = InOutEnum.FromDevice
            NewLine.Width = W
            If PanelControl1.Children.Count > 1 Then
                Dim LastItem As ucColoredDataItem = PanelControl1.Children(PanelControl1.Children.Count - 1 - 1)
                ' A break after text is squeezed to a height of 3. A break directly after another
                ' break keeps its normal height, so an empty line still takes up space.
                If LastItem.Width <> W Then
                    NewLine.Height = 3
                End If
                ' Taking the previous item's timestamp keeps the break next to that item in
                ' timestamp-ordered inserts and in range selection.
                NewLine.Data.DateOfEntry = LastItem.Data.DateOfEntry
            End If
            AddHandler NewLine.SelectionRequest, AddressOf SelectionRequest
            PanelControl1.Children.Insert(PanelControl1.Children.Count() - 1, NewLine)
        End If
    End Sub

    Private Delegate Sub NoArgDelegate()
    ''' <summary>
    ''' Removes every data item and steps past any other child, stopping when one child remains. The
    ''' index i only advances past children that are not data items.
    ''' </summary>
    Public Sub Clear() Implements ITerminalDsp.Clear
        Dim i As Integer = 0
        Do While PanelControl1.Children.Count <> 1
            If TypeOf PanelControl1.Children(i) Is ucColoredDataItem Then
                Dim item As ucColoredDataItem = DirectCast(PanelControl1.Children(i), ucColoredDataItem)
                RemoveHandler item.SelectionRequest, AddressOf SelectionRequest
                PanelControl1.Children.RemoveAt(i)
            Else
                i += 1
            End If
        Loop
        _CharCounter = 0
    End Sub
    Public Sub SetSearch()
        SetSearch(_LastSearchValue1, _LastSearchValue2, _LastSearchValue3)
    End Sub
    ''' <summary>
    ''' Only stores the term. The next parameterless SetSearch call or the next append applies it to
    ''' the items.
    ''' </summary>
    Public Sub SetSearch(value As String, SearchNumber As Integer)
        Select Case SearchNumber
            Case 1
                _LastSearchValue1 = value
            Case 2
                _LastSearchValue2 = value
            Case 3
                _LastSearchValue3 = value
        End Select

    End Sub
    ''' <summary>
    ''' Off the dispatcher thread, it re-enters through the parameterless overload, which passes the
    ''' stored terms; that overload is its only caller, so the values are the same. Any exception
    ''' from an item is swallowed.
    ''' </summary>
    Private Sub SetSearch(v1 As String, v2 As String, v3 As String)
        If Not Me.Dispatcher.CheckAccess Then
            Dim d As New NoArgDelegate(AddressOf SetSearch)
            Me.Dispatcher.Invoke(d)
        Else


            Try
                Dim i As Integer = 0
                ' Acts as an If: returns at once when the panel holds only the trailing child.
                Do While PanelControl1.Children.Count = 1
                    Exit Sub
                Loop

                Do While i <= PanelControl1.Children.Count - 1
                    If TypeOf PanelControl1.Children(i) Is ucColoredDataItem Then
                        Dim item As ucColoredDataItem = DirectCast(PanelControl1.Children(i), ucColoredDataItem)
                        item.SetSearch(v1, 1)
                        item.SetSearch(v2, 2)
                        item.SetSearch(v3, 3)
                    End If
                    i += 1
                Loop
            Catch ex As Exception
            End Try


        End If
    End Sub

    ''' <summary>
    ''' Makes this control the DataContext when none is set, so XAML bindings without an explicit
    ''' source use its own properties.
    ''' </summary>
    Private Sub ucRtbCalrarel_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
        If DataContext Is Nothing Then
            DataContext = Me
        End If
    End Sub

    Private Sub ucRtbCalrarel_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    ''' <summary>
    ''' Ctrl+V, or Ctrl+Insert with non-empty clipboard text, sends the clipboard to the device and
    ''' returns; Ctrl+V is sent even when the clipboard text is empty. A clipboard failure is
    ''' swallowed, and the key goes on to the key-code check.
    ''' </summary>
    Private Sub txt1_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.LeftCtrl Then
            CtrlPressedLeft = True
        End If
        If e.Key = Key.RightCtrl Then
            CtrlPressedRight = True
        End If

        If (CtrlPressedLeft Or CtrlPressedRight) AndAlso e.Key = Key.V _
            Or ((CtrlPressedLeft Or CtrlPressedRight) AndAlso e.Key = Key.Insert AndAlso Clipboard.GetText.Length > 0) Then
            Try
                Dim NewItem As New clsQueueItem
                NewItem.FromString(Clipboard.GetText, Me.Encoding)
                Dim Items As New clsQueueItems
                Items.Add(NewItem)
                RaiseEvent SendToDevice(Me, Items)
                e.Handled = True
                Exit Sub
            Catch ex As Exception

            End Try
        End If
        ' With UseControlCharacters set every key takes this path; otherwise only Return does.
        If UseControlCharacters OrElse ((e.Key = System.Windows.Input.Key.Return OrElse e.Key = System.Windows.Input.Key.Return)) Then
            Dim converter As New System.Windows.Forms.KeysConverter()
            Dim s As String = converter.ConvertToString(e.Key)
            Try
                Dim ex As System.Windows.Forms.Keys = CType(converter.ConvertFrom(s), System.Windows.Forms.Keys)

                ' Only keys whose converted name is longer than one character are sent here, as
                ' the character with the key's numeric code. Keys with one-character names stay
                ' unhandled and arrive through PreviewTextInput. Code 13 with Ctrl held is sent as
                ' a line feed instead.
                If s.Length > 1 Then
                    Dim keyCode As Integer = CInt(ex)
                    Dim u As String = ChrW(keyCode)
                    If keyCode = 13 And (CtrlPressedLeft Or CtrlPressedRight) Then
                        u = vbLf
                    End If
                    Dim NewItem As New clsQueueItem
                    NewItem.FromString(u, Me.Encoding)
                    Dim Items As New clsQueueItems
                    Items.Add(NewItem)
                    RaiseEvent SendToDevice(Me, Items)
                    e.Handled = True
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub txt1_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyUp
        If e.Key = Key.LeftCtrl Then
            CtrlPressedLeft = False
        End If
        If e.Key = Key.RightCtrl Then
            CtrlPressedRight = False
        End If
    End Sub

    ''' <summary>
    ''' Marks every text input as handled, so child controls receive no typing. The text goes only
    ''' to the device and is not added to the panel here.
    ''' </summary>
    Private Sub txt1_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles Me.PreviewTextInput
        Dim text As String = e.Text
        Dim systemText As String = e.SystemText
        Dim controlText As String = e.ControlText
        Dim modifiers As ModifierKeys = Keyboard.Modifiers

        e.Handled = True
        If (Not String.IsNullOrEmpty(text)) Then
            Dim NewItem As New clsQueueItem
            NewItem.FromString(text, Me.Encoding)
            Dim Items As New clsQueueItems
            Items.Add(NewItem)
            RaiseEvent SendToDevice(Me, Items)
        End If

        If (Not String.IsNullOrEmpty(controlText)) AndAlso UseControlCharacters Then
            Dim NewItem As New clsQueueItem
            NewItem.FromString(controlText, Me.Encoding)
            Dim Items As New clsQueueItems
            Items.Add(NewItem)
            RaiseEvent SendToDevice(Me, Items)
        End If

    End Sub
    ''' <summary>
    ''' Focus moves through BeginInvoke, so it happens after the dispatcher's current work rather
    ''' than inside the caller.
    ''' </summary>
    Public Sub FocusControl()
        Me.Dispatcher.BeginInvoke(Sub()
                                      txtDummy.Focus()
                                  End Sub)
    End Sub
    ''' <summary>
    ''' Swaps the dim overlay for the focus frame and lets the cursor blink at full opacity.
    ''' </summary>
    Private Sub txt1_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus

        RectDarken.Visibility = Windows.Visibility.Collapsed
        RectFocus.Visibility = Windows.Visibility.Visible

        _Focused = True
        UpdateBlinkRectangle()
    End Sub
    ''' <summary>
    ''' The cursor is bright only while the control is focused and in the ON phase; otherwise it is
    ''' dimmed to 0.01 rather than hidden.
    ''' </summary>
    Private Sub UpdateBlinkRectangle()
        If _Focused And _TimerBlinkCursor.Tag.ToString = "ON" Then
            BlinkRectangle.Opacity = 1
        Else
            BlinkRectangle.Opacity = 0.01
        End If

    End Sub
    ''' <summary>
    ''' Scrolls to the panel's height unless the offset is already within 5 units of it.
    ''' </summary>
    Private Sub _TimerScrollToEnd_Tick(sender As Object, e As EventArgs) Handles _TimerScrollToEnd.Tick
        _TimerScrollToEnd.Stop()
        Dim Lastvalue As Double = ScrollViewer1.VerticalOffset
        Dim d As Double = Math.Abs(Lastvalue - PanelControl1.ActualHeight)
        If d > 5 Then
            ScrollViewer1.ScrollToVerticalOffset(PanelControl1.ActualHeight)
        End If
    End Sub
    Private Sub txt1_LostFocus(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus
        RectDarken.Visibility = Windows.Visibility.Visible
        RectFocus.Visibility = Windows.Visibility.Collapsed
        _Focused = False
        UpdateBlinkRectangle()
    End Sub
    ''' <summary>
    ''' Appends the items and, when the checkbox is set, a line break after them.
    ''' </summary>
    Private Sub DisplayOnScreen(items As clsQueueItems)


        AppendData(items)
        If _LineBreakAfterInOut Then AppendLineBreak()
    End Sub
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _TimerScrollToEnd = New System.Windows.Threading.DispatcherTimer()
        _TimerScrollToEnd.Interval = System.TimeSpan.FromMilliseconds(2000)


        _TimerBlinkCursor = New System.Windows.Threading.DispatcherTimer()
        _TimerBlinkCursor.Interval = TimeSpan.FromMilliseconds(600)
        _TimerBlinkCursor.Tag = "OFF"
        _TimerBlinkCursor.Start()
        ' Applies the unfocused look at startup. It calls UpdateBlinkRectangle, which reads the
        ' blink timer's Tag, so the timer has to be set up first.
        txt1_LostFocus(Nothing, Nothing)

        chkAutoLineBreak.IsChecked = True
        chkReadWriteReturn.IsChecked = False


        cmbFontSize.Items.Clear()
        cmbFontSize.Items.Add(08R)
        cmbFontSize.Items.Add(10R)
        cmbFontSize.Items.Add(12R)
        cmbFontSize.Items.Add(14R)
        cmbFontSize.Items.Add(15R)
        cmbFontSize.Items.Add(16R)
        cmbFontSize.Items.Add(18R)
        cmbFontSize.Items.Add(20R)
        cmbFontSize.Items.Add(22R)
        cmbFontSize.Items.Add(24R)
        cmbFontSize.Items.Add(28R)
        cmbFontSize.Items.Add(54R)
        ' Index 3 is 14, which matches the FontSizeItems default.
        cmbFontSize.SelectedIndex = 3

    End Sub
    ''' <summary>
    ''' Switches phase on each tick: after a 600 ms interval it moves to a 400 ms OFF phase, after a
    ''' 400 ms interval back to a 600 ms ON phase. Starting from 600 ms with Tag OFF, the cursor
    ''' stays dim for 1 s, then cycles ON 600 ms, OFF 400 ms.
    ''' </summary>
    Private Sub _TimerBlinkCursor_Tick(sender As Object, e As EventArgs) Handles _TimerBlinkCursor.Tick
        If _TimerBlinkCursor.Interval.TotalMilliseconds > 400 Then
            _TimerBlinkCursor.Interval = TimeSpan.FromMilliseconds(400)
            _TimerBlinkCursor.Tag = "OFF"
        Else
            _TimerBlinkCursor.Interval = TimeSpan.FromMilliseconds(600)
            _TimerBlinkCursor.Tag = "ON"
        End If
        UpdateBlinkRectangle()
    End Sub

    Private Sub itemCut_Click(sender As Object, e As RoutedEventArgs)
        Dim t As MenuItem = DirectCast(sender, MenuItem)
    End Sub

    ''' <summary>
    ''' Joins item texts in panel order: all items when the menu item's CommandParameter is "all",
    ''' otherwise only the selected ones.
    ''' </summary>
    Private Sub itemCopy_Click(sender As Object, e As RoutedEventArgs)
        Dim t As MenuItem = DirectCast(sender, MenuItem)
        Dim txt As String = ""
        For Each Lineobj As FrameworkElement In PanelControl1.Children
            If TypeOf Lineobj Is ucColoredDataItem Then
                Dim item As ucColoredDataItem = DirectCast(Lineobj, ucColoredDataItem)
                If t.CommandParameter.ToString = "all" Or item.IsSelected Then
                    txt &= item.Data.Text
                End If
            End If
        Next
        Dim fullCharacter As Boolean = True


        ' When i reaches 32 it jumps to 125. Characters 0–31 and 125–255 trigger the prompt, and
        ' 32–124 do not.
        For i As Integer = 0 To 255
            If i = 32 Then i = 125 'Skip Numbers and big characters
            If txt.Contains(Chr(i)) Then
                fullCharacter = False
            End If
        Next
        If Not fullCharacter Then
            ' Yes replaces the text with StringNormalized's readable form; No copies the raw text.
            Dim r As MessageBoxResult = MessageBox.Show("The message contains unreadable command characters. Would you like to convert it to readable masked chars in [ ]?", "Not clipboard compatible", MessageBoxButton.YesNo)
            If r = Windows.MessageBoxResult.Yes Then
                txt = ucColoredDataItem.StringNormalized(txt, False)
            End If
        End If

        Clipboard.Clear()
        Clipboard.SetText(txt)

    End Sub

    ''' <summary>
    ''' With exactly one item selected, that item's text is replaced locally with the clipboard text
    ''' through a clone that keeps its encoding, and nothing is sent. With none or several selected,
    ''' the clipboard text is sent to the device instead. Any error is shown in a message box.
    ''' </summary>
    Private Sub itemPaste_Click(sender As Object, e As RoutedEventArgs)
        Dim t As MenuItem = DirectCast(sender, MenuItem)
        Dim brutto As New Collections.Generic.List(Of ucColoredDataItem)
        For Each Lineobj As FrameworkElement In PanelControl1.Children
            If TypeOf Lineobj Is ucColoredDataItem Then
                Dim item As ucColoredDataItem = DirectCast(Lineobj, ucColoredDataItem)
                If item.IsSelected Then
                    brutto.Add(item)
                End If
            End If
        Next
        Try

            If brutto.Count = 1 Then
                Dim NewData As clsQueueItem = brutto(0).Data.Clone
                NewData.FromString(Clipboard.GetText, NewData.Encoding)
                brutto(0).Data = NewData
            Else
                Dim NewItem As New clsQueueItem
                NewItem.FromString(Clipboard.GetText, Me.Encoding)
                Dim Items As New clsQueueItems
                Items.Add(NewItem)
                RaiseEvent SendToDevice(Me, Items)


            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Paste", MessageBoxButton.OK)
        End Try

    End Sub

    ''' <summary>
    ''' Starts the empty-region check; see _CheckForEmptyRegionClick.
    ''' </summary>
    Private Sub PanelControl1_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles PanelControl1.MouseLeftButtonDown
        _CheckForEmptyRegionClick = True
    End Sub

    Private Sub PanelControl1_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles PanelControl1.MouseLeftButtonUp
        If _CheckForEmptyRegionClick Then
            SelectionRequest(Nothing, True)
        End If
    End Sub

    ''' <summary>
    ''' Maps the radio button's label to a depth. A lower depth only trims the panel at the next
    ''' append.
    ''' </summary>
    Private Sub RibbonRadioButton_Checked(sender As Object, e As RoutedEventArgs)
        Dim selectedButton As Controls.RadioButton = e.Source
        Select Case selectedButton.Content.ToString
            Case "Short"
                Me.HistoryDepth = 300
            Case "Medium"
                Me.HistoryDepth = 3000
            Case "Huge"
                Me.HistoryDepth = 50000
            Case "Unlimited"
                Me.HistoryDepth = 9999999
        End Select
    End Sub

    Private Sub chkLineBreakAfterInOut_Checked(sender As Object, e As RoutedEventArgs) Handles chkLineBreakAfterInOut.Checked, chkLineBreakAfterInOut.Unchecked
        _LineBreakAfterInOut = chkLineBreakAfterInOut.IsChecked.Value
    End Sub
    ''' <summary>
    ''' Data from both directions is shown the same way, and AppendData drops it while inactive.
    ''' datas is passed ByRef but not changed here.
    ''' </summary>
    Public Sub OnDataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromDevice
        Me.AppendData(datas)
        SetSearch()
    End Sub
    Public Sub OnDataReceivedFromUser(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromUser
        Me.AppendData(datas)
        SetSearch()
    End Sub

End Class
