' Shows traffic to and from a device in a rich text box, colouring each item by its direction.
' Keystrokes, pasted text and context-menu pastes are not inserted into the box; they are raised
' as DataToSend events instead. Incoming batches enter through AppendData, which drops them when
' too many are pending. Accepted batches go to a background thread that marshals back to the
' dispatcher, and _ProcessCounter counts them until their text is inserted. Three dispatcher
' timers follow each append: one scrolls to the end, one trims the oldest text once the length
' passes HistoryDepth, and one clears IsOverflow five seconds after it last changed. Selection
' changes start a background worker that waits about half a second and then writes the selection's
' character range into SelectionInfo on the dispatcher.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Threading

''' <summary>
''' Interaction logic for ucRtb.xaml
''' </summary>
Partial Public Class ucRtb
    Inherits UserControl

    ''' <summary>
    ''' Changes are mirrored into _Active so that threads other than the dispatcher can read the
    ''' flag without calling GetValue.
    ''' </summary>
    Public Shared ReadOnly ActiveProperty As DependencyProperty = DependencyProperty.Register("Active", GetType(Boolean), GetType(ucRtb), New FrameworkPropertyMetadata(False, AddressOf OnActiveChanged))
    Public Shared ReadOnly IsOverflowProperty As DependencyProperty = DependencyProperty.Register("IsOverflow", GetType(Boolean), GetType(ucRtb), New FrameworkPropertyMetadata(False, AddressOf OnIsOverflowChanged))
    Public Shared ReadOnly TextSizeProperty As DependencyProperty = DependencyProperty.Register("TextSize", GetType(Double), GetType(ucRtb), New FrameworkPropertyMetadata(12.0))
    ''' <summary>
    ''' Defaults to True, so wrapping is on until a caller turns it off.
    ''' </summary>
    Public Shared ReadOnly AutoLineBreakProperty As DependencyProperty = DependencyProperty.Register("AutoLineBreak", GetType(Boolean), GetType(ucRtb), New FrameworkPropertyMetadata(True, AddressOf OnAutoLineBreakChanged))
    Public Shared ReadOnly ReadWriteReturnProperty As DependencyProperty = DependencyProperty.Register("ReadWriteReturn", GetType(Boolean), GetType(ucRtb), New FrameworkPropertyMetadata(True))
    ''' <summary>
    ''' This is the maximum document text length, in characters, kept by the trim timer; anything
    ''' beyond it is cut from the start.
    ''' </summary>
    Public Shared ReadOnly HistoryDepthProperty As DependencyProperty = DependencyProperty.Register("HistoryDepth", GetType(Int32), GetType(ucRtb), New FrameworkPropertyMetadata(999999))
    ''' <summary>
    ''' Used to turn pasted and typed strings into queue items before they are raised through
    ''' DataToSend.
    ''' </summary>
    Public Shared ReadOnly EncodingProperty As DependencyProperty = DependencyProperty.Register("Encoding", GetType(System.Text.Encoding), GetType(ucRtb), New FrameworkPropertyMetadata(System.Text.Encoding.Default, AddressOf OnEncodingChanged))
    ''' <summary>
    ''' When True, every key in the PreviewKeyDown check is tried as a control character, and
    ''' control text from text input is also sent.
    ''' </summary>
    Public Shared ReadOnly UseControlCharactersProperty As DependencyProperty = DependencyProperty.Register("UseControlCharacters", GetType(Boolean), GetType(ucRtb), New FrameworkPropertyMetadata(False))

    ''' <summary>
    ''' The two flags are set in PreviewKeyDown and cleared in PreviewKeyUp, so together they tell
    ''' whether either Ctrl key is held.
    ''' </summary>
    Private CtrlPressedLeft As Boolean
    Private CtrlPressedRight As Boolean
    ''' <summary>
    ''' Raised with a one-item batch for each paste, typed text or control key.
    ''' </summary>
    Public Event DataToSend(datas As clsQueueItems)

    ''' <summary>
    ''' Runs DoWork off the dispatcher, so the 520 ms sleep there does not block the UI.
    ''' </summary>
    Private WithEvents BW_IndexCalcer As New BackgroundWorker
    ''' <summary>
    ''' Counts batches accepted by AppendData whose text is not yet in the document. AppendData
    ''' increments it before starting a thread, and the dispatcher pass of AppendStringAsync
    ''' decrements it.
    ''' </summary>
    Private _ProcessCounter As Int32
    ''' <summary>
    ''' Marks the instant until which AppendData drops every batch; starting at Now means nothing is
    ''' dropped at first.
    ''' </summary>
    Private _OverflowStart As DateTime = Now


    Public Property SelectionInfo As SelectionInfo
    Private WithEvents _TimerGetTextLengthForBufferTrim As DispatcherTimer

    ''' <summary>
    ''' Text length measured at the last trim tick.
    ''' </summary>
    Private _TextLength As Int32
    ''' <summary>
    ''' Created in the constructor, because AppendStringAsync reads IsEnabled on it without checking
    ''' for Nothing.
    ''' </summary>
    Private WithEvents _TimerScrollToEnd As DispatcherTimer
    Private WithEvents _TimerOverflowRemover As DispatcherTimer
    ''' <summary>
    ''' A copy of Active that AppendData and AppendLineBreak can check from any thread.
    ''' </summary>
    Private _Active As Boolean
    Public Property Active As Boolean
        Get
            Return GetValue(ActiveProperty)
        End Get
        Set(value As Boolean)
            SetValue(ActiveProperty, value)
        End Set
    End Property
    Private Shared Sub OnActiveChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim uc As ucRtb = d
        uc.OnActiveChanged(e.OldValue, uc.Active)
    End Sub
    ''' <summary>
    ''' Called by the shared callback only when the property value actually changes.
    ''' </summary>
    Protected Overridable Sub OnActiveChanged(oldActive As Boolean, newActive As Boolean)
        _Active = newActive
    End Sub
    Public Property IsOverflow As Boolean
        Get
            Return GetValue(IsOverflowProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsOverflowProperty, value)
        End Set
    End Property
    Private Shared Sub OnIsOverflowChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim uc As ucRtb = d
        uc.OnIsOverflowChanged(e.OldValue, uc.IsOverflow)
    End Sub
    ''' <summary>
    ''' The timer is created on first use. Stopping and then starting it restarts the five-second
    ''' countdown, so IsOverflow is cleared five seconds after its most recent change.
    ''' </summary>
    Protected Overridable Sub OnIsOverflowChanged(oldIsOverflow As Boolean, newIsOverflow As Boolean)
        If _TimerOverflowRemover Is Nothing Then
            _TimerOverflowRemover = New DispatcherTimer()
            _TimerOverflowRemover.Interval = TimeSpan.FromMilliseconds(5000)
        End If
        _TimerOverflowRemover.Stop()
        _TimerOverflowRemover.Start()

    End Sub

    Public Property TextSize As Double
        Get
            Return GetValue(TextSizeProperty)
        End Get
        Set(value As Double)
            SetValue(TextSizeProperty, value)
        End Set
    End Property
    Public Property AutoLineBreak As Boolean
        Get
            Return GetValue(AutoLineBreakProperty)
        End Get
        Set(value As Boolean)
            SetValue(AutoLineBreakProperty, value)
        End Set
    End Property
    Private Shared Sub OnAutoLineBreakChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim uc As ucRtb = d
        uc.OnAutoLineBreakChanged(e.OldValue, uc.AutoLineBreak)
    End Sub
    ''' <summary>
    ''' A fixed PageWidth of 10000 stops the document from wrapping, so long lines need the
    ''' horizontal scroll bar. NaN lets the page width follow the control again.
    ''' </summary>
    Protected Overridable Sub OnAutoLineBreakChanged(oldAutoLineBreak As Boolean, newAutoLineBreak As Boolean)
        If newAutoLineBreak = False Then
            rtb.Document.PageWidth = 10000
            rtb.HorizontalScrollBarVisibility = ScrollBarVisibility.Visible
        Else
            rtb.Document.PageWidth = Double.NaN
            rtb.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        End If
    End Sub

    Public Property ReadWriteReturn As Boolean
        Get
            Return GetValue(ReadWriteReturnProperty)
        End Get
        Set(value As Boolean)
            SetValue(ReadWriteReturnProperty, value)
        End Set
    End Property
    Public Property HistoryDepth As Int32
        Get
            Return GetValue(HistoryDepthProperty)
        End Get
        Set(value As Int32)
            SetValue(HistoryDepthProperty, value)
        End Set
    End Property
    Public Property Encoding As System.Text.Encoding
        Get
            Return GetValue(EncodingProperty)
        End Get
        Set(value As System.Text.Encoding)
            SetValue(EncodingProperty, value)
        End Set
    End Property
    Private Shared Sub OnEncodingChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim uc As ucRtb = d
        uc.OnEncodingChanged(e.OldValue, uc.Encoding)
    End Sub
    Protected Overridable Sub OnEncodingChanged(oldEncoding As System.Text.Encoding, newEncoding As System.Text.Encoding)
        UpdateView()
    End Sub
    Public Property UseControlCharacters As Boolean
        Get
            Return GetValue(UseControlCharactersProperty)
        End Get
        Set(value As Boolean)
            SetValue(UseControlCharactersProperty, value)
        End Set
    End Property

    Private Sub UpdateView()

    End Sub
    Private Delegate Sub DataDelegate(obj As Object)
    ''' <summary>
    ''' Appends data to the current ucRtb. In order to prevent the hole system to become unstable the system
    ''' will skip data if required depending on load of the system
    ''' </summary>
    Public Sub AppendData(datas As clsQueueItems)

        ' Returns at once while inactive; the constructor's AppendData(Nothing) call ends here
        ' because _Active starts False.
        If _Active = False Then Exit Sub

        ' The thread is built before the load check but started only if the batch is accepted.
        Dim paramtStart As ParameterizedThreadStart = New ParameterizedThreadStart(AddressOf AppendStringAsync)
        Dim thr As Thread = New Thread(paramtStart)
        thr.IsBackground = True
        thr.Priority = ThreadPriority.BelowNormal
        thr.Name = "ucRtb_AppendString"

        ' A batch is dropped when more than five are still pending, or while the one-second hold
        ' set below has not yet run out. For example, with six batches pending, the seventh call
        ' sets the hold, and every call in the next second is dropped even if the backlog clears.
        If _ProcessCounter > 5 Or DateTime.Now.Subtract(_OverflowStart).TotalMilliseconds < 0 Then
            ' The hold is pushed one second ahead only while batches are still pending.
            If _ProcessCounter > 0 Then _OverflowStart = Now.Add(TimeSpan.FromSeconds(1))
            ' BeginInvoke lets this run from a non-dispatcher caller, because IsOverflow is a
            ' dependency property owned by the dispatcher.
            Me.Dispatcher.BeginInvoke(Sub() IsOverflow = True)
            Exit Sub
        Else
            Me.Dispatcher.BeginInvoke(Sub() IsOverflow = False)
        End If


        ' Incremented before Start, so the next AppendData call sees this batch as pending even if
        ' the thread has not run yet.
        Interlocked.Increment(_ProcessCounter)
        thr.Start(datas)

    End Sub

    Private Delegate Sub NoArgDelegate()
    Public Property SearchText As String = ""
    ''' <summary>
    ''' Called first on the worker thread, where Dispatcher.Invoke re-enters it on the dispatcher
    ''' and blocks until the batch is inserted. Only that second pass touches the document and the
    ''' counter.
    ''' </summary>
    Private Sub AppendStringAsync(obj As Object)
        Dim sw2 As New Stopwatch()
        sw2.Start()

        If Me.Dispatcher.CheckAccess() = False Then
            Dim d As New DataDelegate(AddressOf AppendStringAsync)
            Dispatcher.Invoke(d, obj)
        Else
            Dim datasToThread As clsQueueItems = obj

            ' Starting the trim timer here means the length is checked one interval after output
            ' begins, and the tick stops the timer again.
            If _TimerGetTextLengthForBufferTrim IsNot Nothing Then
                If Not _TimerGetTextLengthForBufferTrim.IsEnabled Then _TimerGetTextLengthForBufferTrim.Start()
            End If

            ' Each item is appended separately so that it can get its own colour: blue bold from
            ' the device, black regular to the device, and gray for any other direction.
            For Each data As clsQueueItem In datasToThread.GetAllItems(InOutEnum.Unknown, False)

                Dim actTextRange As TextRange = New TextRange(rtb.Document.ContentEnd, rtb.Document.ContentEnd)
                ' The item is inserted at the document end, and the range then spans just the new
                ' text, so the colour and weight apply only to it.
                actTextRange.Text = StringNormalized(data.Text, ReadWriteReturn)
                If data.Direction = InOutEnum.FromDevice Then
                    actTextRange.ApplyPropertyValue(TextElement.ForegroundProperty, New SolidColorBrush(Colors.Blue))
                    actTextRange.ApplyPropertyValue(TextElement.FontWeightProperty, FontWeights.Bold)

                ElseIf data.Direction = InOutEnum.ToDevice Then
                    actTextRange.ApplyPropertyValue(TextElement.ForegroundProperty, New SolidColorBrush(Colors.Black))
                    actTextRange.ApplyPropertyValue(TextElement.FontWeightProperty, FontWeights.Regular)

                Else
                    actTextRange.ApplyPropertyValue(TextElement.ForegroundProperty, New SolidColorBrush(Colors.Gray))
                    actTextRange.ApplyPropertyValue(TextElement.FontWeightProperty, FontWeights.Regular)

                End If

                ' Moving the caret to the end keeps it after the new text.
                rtb.CaretPosition = rtb.Document.ContentEnd

            Next

            ' Enabling only when idle means a burst of batches causes one scroll, at most 500 ms
            ' after the first of them.
            If _TimerScrollToEnd.IsEnabled = False Then
                _TimerScrollToEnd.IsEnabled = True
            End If

            ' Decremented on the dispatcher after insertion, so the counter covers the whole wait
            ' for the dispatcher.
            Interlocked.Decrement(_ProcessCounter)
            sw2.Stop()

        End If
    End Sub

    ''' <summary>
    ''' Moves forward one symbol at a time from start, counting steps whose preceding context is
    ''' text or none, until x are counted or the document end is reached. With x = 0 the start
    ''' pointer is returned unchanged.
    ''' </summary>
    Public Function GoToPoint(start As TextPointer, x As Int32) As TextPointer
        Dim i As Int32 = 0
        Dim ptrTemp As TextPointer = start
        Do Until i >= x
            If ptrTemp.GetPointerContext(LogicalDirection.Backward) = TextPointerContext.Text Or ptrTemp.GetPointerContext(LogicalDirection.Backward) = TextPointerContext.None Then
                i += 1
            End If
            ' At the document end there is no next position, so the current pointer is returned
            ' early.
            If ptrTemp.GetPositionAtOffset(1, LogicalDirection.Forward) Is Nothing Then
                Return ptrTemp
            Else
                ptrTemp = ptrTemp.GetPositionAtOffset(1, LogicalDirection.Forward)
            End If
        Loop
        Return ptrTemp
    End Function


    ''' <summary>
    ''' Appends a new line to the current datastream.
    ''' </summary>
    Public Sub AppendLineBreak()

        If _Active = False Then Exit Sub

        ' When called off the dispatcher, the method invokes itself synchronously on it and then
        ' returns.
        If Me.Dispatcher.CheckAccess() = False Then
            Dim d As New NoArgDelegate(AddressOf AppendLineBreak)
            Dispatcher.Invoke(d)
        Else

            rtb.CaretPosition = rtb.Document.ContentEnd
            rtb.ScrollToEnd()
            ' The caret is moved to the end and scrolled both before and after the append, so the
            ' view stays at the end.
            rtb.AppendText(vbCrLf)
            rtb.CaretPosition = rtb.Document.ContentEnd
            rtb.ScrollToEnd()

        End If

    End Sub

    ''' <summary>
    ''' Empties the document by replacing a select-all range with an empty string.
    ''' </summary>
    Public Sub Clear()
        rtb.SelectAll()
        Dim actTextRange As TextRange = rtb.Selection
        actTextRange.Text = ""
        ' Resetting the counter lets AppendData accept new batches straight away, whatever was
        ' pending.
        _ProcessCounter = 0
    End Sub

    Public Shared Function StringNormalized(value As String) As String
        Return StringNormalized(value, False)
    End Function
    Public Shared Function StringNormalized(value As String, ReadWriteReturn As Boolean) As String
        Return StringNormalized(value, ReadWriteReturn, False)
    End Function
    ''' <summary>
    ''' Builds a display string one character at a time. With ReadWriteReturn, CR is kept and LF is
    ''' dropped. Other characters that pass the check below are copied, and the rest become "[code]"
    ''' or are left out. For example, "OK" CR LF gives "OK" CR with ReadWriteReturn, and
    ''' "OK[13][10]" without it.
    ''' </summary>
    Public Shared Function StringNormalized(value As String, ReadWriteReturn As Boolean, HideUnpritableChars As Boolean) As String

        Dim result As String = ""

        For a As Int32 = 0 To value.Length - 1
            Dim charToAdd As String = value.Substring(a, 1)
            Dim charToAddInt As Int32 = AscW(charToAdd)

            ' Setting the code to -1 marks the character as handled, so the bracket check below
            ' skips it.
            If ReadWriteReturn = True Then
                If charToAddInt = 13 Then
                    result += vbCr
                    charToAddInt = -1
                End If

                If charToAddInt = 10 Then
                    charToAddInt = -1
                End If
            End If

            If charToAddInt <> -1 Then
                '--- if HideUnpritableChars is true then do not add
                If charToAddInt < 32 Or charToAddInt > 255 Or charToAddInt = 144 Or charToAddInt = 129 Or charToAddInt = 141 Or charToAddInt = 143 Or charToAddInt = 157 Or charToAddInt = 160 Then
                    If HideUnpritableChars = False Then
                        result += "[" + charToAddInt.ToString + "]"
                    End If
                Else
                    result += value.Substring(a, 1)
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Writes every character as its code in brackets, so "AB" becomes "[65][66]"; Nothing gives an
    ''' empty string.
    ''' </summary>
    Public Shared Function StringAsciis(value As String) As String
        Dim result As String = ""
        If value Is Nothing Then value = String.Empty
        For a As Int32 = 0 To value.Length - 1
            Dim charToAdd As String = value.Substring(a, 1)
            Dim charToAddInt As Int32 = AscW(charToAdd)
            result += "[" + charToAddInt.ToString + "]"
        Next
        Return result
    End Function

    Public Sub New()
        InitializeComponent()

        ' Must exist before any append runs, because AppendStringAsync uses this timer without a
        ' Nothing check.
        _TimerScrollToEnd = New DispatcherTimer()
        _TimerScrollToEnd.Interval = TimeSpan.FromMilliseconds(500)

        AppendData(Nothing)

        ' Called directly because the property callback fires only on a change, and the default
        ' True would otherwise never set PageWidth and the scroll bar.
        OnAutoLineBreakChanged(AutoLineBreak, AutoLineBreak)

        Dim tmp As ContextMenu = rtb.ContextMenu

        ' The first append starts this timer, and its tick stops it again.
        _TimerGetTextLengthForBufferTrim = New DispatcherTimer()
        _TimerGetTextLengthForBufferTrim.Interval = TimeSpan.FromMilliseconds(2000)

    End Sub

    Private Sub rtb_Loaded(sender As Object, e As RoutedEventArgs) Handles rtb.Loaded

    End Sub



    Private Sub rtb_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles rtb.PreviewKeyDown

        If e.Key = Key.LeftCtrl Then CtrlPressedLeft = True
        If e.Key = Key.RightCtrl Then CtrlPressedRight = True

        '--- check for ctrl + v
        If ((CtrlPressedLeft Or CtrlPressedRight) AndAlso e.Key = Key.V) Or (Keyboard.Modifiers = ModifierKeys.Shift AndAlso e.Key = Key.Insert AndAlso Clipboard.GetText.Length > 0) Then
            Try
                Dim data As New clsQueueItem
                data.FromString(Clipboard.GetText, Encoding)
                Dim theData As New clsQueueItems
                theData.Add(data)
                RaiseEvent DataToSend(theData)
                e.Handled = True
                Exit Sub
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End If

        ' Enter and Return are always tried here; other keys only when UseControlCharacters is on.
        If UseControlCharacters Or (e.Key = Key.Enter Or e.Key = Key.Return) Then
            Dim key_c As New System.Windows.Forms.KeysConverter
            '--- convert to string
            Dim charToSend As String = key_c.ConvertToString(e.Key)
            Try
                '--- convert to navigation key
                Dim keyAsNavigationKey As System.Windows.Forms.Keys = key_c.ConvertFrom(charToSend)
                ' Only Back, Tab, Return and Escape are sent, as the character whose code equals
                ' the Keys value, for example 13 for Return. If conversion fails, the exception is
                ' swallowed and the key is left unhandled.
                If charToSend.Length > 1 AndAlso (keyAsNavigationKey = System.Windows.Forms.Keys.Back OrElse keyAsNavigationKey = System.Windows.Forms.Keys.Tab OrElse keyAsNavigationKey = System.Windows.Forms.Keys.Return OrElse keyAsNavigationKey = System.Windows.Forms.Keys.Escape) Then
                    Dim charToSendAsInt32 As Int32 = keyAsNavigationKey
                    Dim charToSendAsString As String = ChrW(charToSendAsInt32)
                    ' Ctrl+Enter sends LF instead of CR.
                    If charToSendAsInt32 = 13 And (CtrlPressedLeft Or CtrlPressedRight) Then charToSendAsString = vbLf
                    Dim data As New clsQueueItem
                    data.FromString(charToSendAsString, Encoding)
                    Dim theData As New clsQueueItems
                    theData.Add(data)
                    RaiseEvent DataToSend(theData)
                    e.Handled = True
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub
    Private Sub rtb_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles rtb.PreviewKeyUp
        If e.Key = Key.LeftCtrl Then CtrlPressedLeft = False
        If e.Key = Key.RightCtrl Then CtrlPressedRight = False
    End Sub

    Private Sub rtb_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles rtb.PreviewTextInput
        Dim s As String = e.Text
        Dim ss As String = e.SystemText
        Dim sc As String = e.ControlText
        Dim m As ModifierKeys = Keyboard.Modifiers
        ' Marked handled before anything else, so typed text never enters the box directly; it
        ' leaves only through DataToSend.
        e.Handled = True
        If String.IsNullOrEmpty(s) = False Then
            Dim data As New clsQueueItem
            data.FromString(s, Encoding)
            Dim theData As New clsQueueItems
            theData.Add(data)
            RaiseEvent DataToSend(theData)
        End If
        ' Control text from the input is forwarded only when UseControlCharacters is on.
        If String.IsNullOrEmpty(sc) = False Then
            If UseControlCharacters Then
                Dim data As New clsQueueItem
                data.FromString(sc, Encoding)
                Dim theData As New clsQueueItems
                theData.Add(data)
                RaiseEvent DataToSend(theData)
            End If
        End If
    End Sub

    Private Sub ucRtb_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
    End Sub

    ''' <summary>
    ''' Copies the selection to the clipboard and then deletes it from the display; nothing is sent.
    ''' </summary>
    Private Sub itemCut_Click(sender As Object, e As RoutedEventArgs)
        Dim menu As MenuItem = sender
        Clipboard.Clear()
        Clipboard.SetText(rtb.Selection.Text)
        rtb.Selection.Text = ""
    End Sub

    Private Sub itemCopy_Click(sender As Object, e As RoutedEventArgs)
        Dim menu As MenuItem = sender
        Clipboard.Clear()
        Clipboard.SetText(rtb.Selection.Text)
    End Sub

    ''' <summary>
    ''' Sends the clipboard text rather than inserting it, the same as Ctrl+V; failures are shown in
    ''' a message box.
    ''' </summary>
    Private Sub itemPaste_Click(sender As Object, e As RoutedEventArgs)
        Dim menu As MenuItem = sender
        Try
            Dim data As New clsQueueItem
            data.FromString(Clipboard.GetText, Encoding)
            Dim theData As New clsQueueItems
            theData.Add(data)
            RaiseEvent DataToSend(theData)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    Private Sub rtb_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles rtb.SelectionChanged

        ' While the worker is busy, further selection changes start nothing. The pending run still
        ' reads the selection when it reaches the dispatcher, so it picks up later changes.
        If BW_IndexCalcer.IsBusy = False Then BW_IndexCalcer.RunWorkerAsync()

    End Sub
    ''' <summary>
    ''' Queued with BeginInvoke because it is called from the worker thread, and both rtb and
    ''' SelectionInfo must be used on the dispatcher.
    ''' </summary>
    Private Sub CalcIndex()
        Me.Dispatcher.BeginInvoke(Sub()
                                      If SelectionInfo IsNot Nothing Then
                                          Dim pointer As Int32 = GetPositionOfCursor(rtb)
                                          Dim indexStart As Int32 = pointer
                                          ' The end index is the start plus the selected text
                                          ' length, so an empty selection gives start equal to
                                          ' end.
                                          Dim indexEnd As Int32 = pointer + rtb.Selection.Text.Length
                                          SelectionInfo.StartIndex = indexStart
                                          SelectionInfo.EndIndex = indexEnd
                                      End If
                                  End Sub)
    End Sub
    ''' <summary>
    ''' Counts text symbols between ContentStart and the caret, so element boundaries do not add to
    ''' the index. The result is a character position in the plain text.
    ''' </summary>
    Private Function GetPositionOfCursor(rtb As RichTextBox) As Int32

        Dim ptr As TextPointer = rtb.Document.ContentStart
        Dim intLength As Int32 = 0
        Dim sel As Int32 = ptr.GetOffsetToPosition(rtb.CaretPosition)

        ' The loop runs at most sel + 1 steps and stops early at the document end.
        For a As Int32 = 0 To sel
            If ptr.GetPositionAtOffset(1, LogicalDirection.Forward) Is Nothing Then Exit For
            If ptr.GetPointerContext(LogicalDirection.Backward) = TextPointerContext.Text Then
                intLength += 1
            End If
            ptr = ptr.GetPositionAtOffset(1, LogicalDirection.Forward)
        Next

        Return intLength

    End Function
    Private Sub BW_IndexCalcer_DoWork(sender As Object, e As DoWorkEventArgs) Handles BW_IndexCalcer.DoWork
        ' The delay gives the selection time to settle before the index is computed.
        Thread.Sleep(520)
        CalcIndex()
    End Sub


    ''' <summary>
    ''' Measures the whole document text, chooses how long the next wait will be, trims the oldest
    ''' text if the limit is passed, and then stops until the next append restarts it.
    ''' </summary>
    Private Sub _TimerGetTextLengthForBufferTrim_Tick(sender As Object, e As EventArgs) Handles _TimerGetTextLengthForBufferTrim.Tick
        Dim sw As New Stopwatch
        sw.Start()
        Dim txtRange = New TextRange(rtb.Document.ContentStart, rtb.Document.ContentEnd)
        _TextLength = txtRange.Text.Length
        ' Above 90 % of the limit, the next check comes after 2 s instead of 5 s. For example,
        ' with HistoryDepth 1000, a length of 950 gives 2 s.
        If _TextLength > (HistoryDepth / 10) * 9 Then
            _TimerGetTextLengthForBufferTrim.Interval = TimeSpan.FromMilliseconds(2000)
        Else
            _TimerGetTextLengthForBufferTrim.Interval = TimeSpan.FromMilliseconds(5000)
        End If
        ' Text beyond the limit is removed from the start; with HistoryDepth 1000 and a length of
        ' 1200, delta is 200.
        If _TextLength > HistoryDepth Then
            Dim delta As Int32 = txtRange.Text.Length - HistoryDepth
            ' Math.Max keeps the offset from going below zero.
            Dim tp As TextPointer = rtb.Document.ContentStart.GetPositionAtOffset(Math.Max(0, delta))
            txtRange = New TextRange(rtb.Document.ContentStart, tp)
            txtRange.Text = ""
        End If
        _TimerGetTextLengthForBufferTrim.Stop()
    End Sub
    ''' <summary>
    ''' Disables itself so it fires only once for each append burst, then moves the caret to the end
    ''' and scrolls there.
    ''' </summary>
    Private Sub _TimerScrollToEnd_Tick(sender As Object, e As EventArgs) Handles _TimerScrollToEnd.Tick
        _TimerScrollToEnd.IsEnabled = False
        rtb.CaretPosition = rtb.Document.ContentEnd
        rtb.ScrollToEnd()
    End Sub
    ''' <summary>
    ''' Fires five seconds after IsOverflow last changed and clears it.
    ''' </summary>
    Private Sub _TimerOverflowRemover_Tick(sender As Object, e As EventArgs) Handles _TimerOverflowRemover.Tick
        IsOverflow = False
        _TimerOverflowRemover.Stop()
    End Sub


End Class
