' A WPF row control for one command: a button click or a tick from ucTimer1 raises SendRequest
' with SendCommand and plays an indicator animation, and bytes passed to Parse are searched for
' the configured start and end markers to pull out the reply. The markers and the data are
' compared as dash-separated hex text. A reply that spans several calls is gathered in
' _ReceiveValueHexTemp while ProcessingToEnd stays True. The reply is then published through
' ReceiveValueHex, which ReceiveValue mirrors in ASCII, and through the Parsed event. Dependency
' properties drive the selection look and restore the remembered cmbIfs entry when Ifs changes.
Option Strict On
Imports System.Timers
Imports System.Text
Imports System.Windows.Threading
Imports System.Windows.Media.Animation

Imports AlteTro.TB.String.modString

Partial Public Class ucCommandRow
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' True once a reply has started but its end marker has not been seen yet; Parse reads and
    ''' writes it across calls, so the next chunk continues the same reply instead of starting over.
    ''' </summary>
    Public ProcessingToEnd As Boolean
    ''' <summary>
    ''' Text of the cmbIfs entry to restore; cmbIfs_SelectionChanged updates it, and
    ''' LoadIfWhenAvailable reapplies it whenever the combo box items might have changed.
    ''' </summary>
    Private _LoadIfWhenAvailable As String = ""


    Private _OldClickDate As Date = Now


#Region "Events"
    Private Sub RaisePropertyChanged(Text As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Text))
    End Sub
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Carries SendCommand; Execute raises it synchronously before any animation is queued.
    ''' </summary>
    Public Event SendRequest(sender As ucCommandRow, Command As String)
    Public Event Selected(sender As ucCommandRow)
    Public Event ReceiveValueHexChanged(sender As ucCommandRow, NewValueHex As String)
    ''' <summary>
    ''' NewValue is the accumulated dash-separated hex of the whole reply, not its decoded text,
    ''' while OriginalData is only the chunk passed to the call that completed it.
    ''' </summary>
    Public Event Parsed(sender As ucCommandRow, NewValue As String, OriginalData As Byte())
#End Region

    ''' <summary>
    ''' Hex of the reply gathered so far; it is cleared when a start marker is found, or, without a
    ''' start marker, when a new reply begins.
    ''' </summary>
    Private _ReceiveValueHexTemp As String = ""

    Private _TimerInterval As Integer = 0
    ''' <summary>
    ''' Forwards every change to ucTimer1.Interval; the equality check lets the tick handler copy
    ''' the timer's interval back without looping.
    ''' </summary>
    Property TimerInterval As Integer
        Get
            Return _TimerInterval
        End Get
        Set(value As Integer)
            If _TimerInterval = value Then Exit Property
            _TimerInterval = value
            If Not ucTimer1 Is Nothing Then
                ucTimer1.Interval = _TimerInterval
            End If
        End Set
    End Property
    Private _IsTimerActive As Boolean = False
    ''' <summary>
    ''' Forwards to ucTimer1.Run, so setting it starts or stops the periodic ExecuteIf calls.
    ''' </summary>
    Property IsTimerActive As Boolean
        Get
            Return _IsTimerActive
        End Get
        Set(value As Boolean)
            If _IsTimerActive = value Then Exit Property
            _IsTimerActive = value
            If Not ucTimer1 Is Nothing Then
                ucTimer1.Run = _IsTimerActive
            End If
        End Set
    End Property

    Private Delegate Sub ParseDelegate(value As String, OriginalData As Byte())
    ''' <summary>
    ''' Always runs on the UI thread, because other threads are marshalled through Dispatcher.Invoke
    ''' and wait for it. The loop handles one start marker per pass, so a chunk holding two complete
    ''' start-to-end replies raises Parsed twice.
    ''' </summary>
    Sub Parse(value As String, OriginalData As Byte())
        If Not Me.Dispatcher.CheckAccess Then
            Dim NewDelegate As New ParseDelegate(AddressOf Parse)
            Me.Dispatcher.Invoke(NewDelegate, value, OriginalData)
            Exit Sub
        End If
        Dim NewDataParsed As String = String.Empty
        Dim Erased As Boolean = False
        Dim ReceiveValueHexIndex As Integer = -1
        Dim dataIndex As Integer = ReceiveValueHexIndex
        Dim valueHex As String = ""
        ' The hex text comes from OriginalData, but only when value is non-empty; otherwise
        ' valueHex stays empty, nothing is parsed, and the loop ends after one pass.
        If value IsNot Nothing AndAlso value.Length > 0 Then valueHex = OriginalData.ToHex("-")
        Do
            If value IsNot Nothing AndAlso value.Length > 0 Then
                ReceiveValueHexIndex = valueHex.IndexOf(Me.ReceiveCommandStartHex, ReceiveValueHexIndex + 1)
                dataIndex = ReceiveValueHexIndex
                If String.IsNullOrEmpty(Me.ReceiveCommandStart) Then dataIndex = -1
                If dataIndex >= 0 Then
                    'process received start parsing
                    Dim bStarted As Boolean = True
                    Me._ReceiveValueHexTemp = ""
                    Erased = True
                    ProcessingToEnd = True
                    ' Skips past the marker's hex text. For example, a 2-character marker found at
                    ' index 6 makes the reply start at 8, and the end search begins at index 9.
                    dataIndex += Me.ReceiveCommandStartHex.Length
                End If
                ' With only an end marker configured, every chunk belongs to the current reply,
                ' and the reply is cleared only when the previous one was already completed.
                If String.IsNullOrEmpty(Me.ReceiveCommandStart) And Not String.IsNullOrEmpty(Me.ReceiveCommandEnd) Then
                    ' -1 lets the end search include the first character, so an end marker that
                    ' opens a chunk closes the reply collected so far.
                    dataIndex = -1
                    If Not ProcessingToEnd Then Me._ReceiveValueHexTemp = ""
                    ProcessingToEnd = True
                End If
                If dataIndex < 0 AndAlso ProcessingToEnd = True Then dataIndex = -1
                If ProcessingToEnd = True Then
                    Erased = True
                    Dim indexEnd As Integer
                    ' IndexOf throws when the start index passes the end of the text, which
                    ' happens when a start marker ends the chunk. indexEnd is then 0, so the else
                    ' branch takes an empty remainder and waits for the next chunk.
                    Try
                        indexEnd = valueHex.IndexOf(Me.ReceiveCommandEndHex, dataIndex + 1)
                    Catch
                        indexEnd = 0
                    End Try
                    ' Without an end marker, the rest of the chunk completes the reply
                    ' immediately.
                    If String.IsNullOrEmpty(Me.ReceiveCommandEnd) Then indexEnd = valueHex.Length - 0 'take fullstring
                    ' A found end marker lies after dataIndex. A missing one gives -1, which is
                    ' never greater than dataIndex, so the else branch keeps collecting.
                    If dataIndex < indexEnd Then

                        ProcessingToEnd = False

                        ' -1 means no start marker in this chunk, so the reply text starts at the
                        ' chunk's first character.
                        If dataIndex = -1 Then dataIndex = 0
                        Dim strReceiveValue As String
                        If dataIndex > -1 Then
                            strReceiveValue = valueHex.Substring(dataIndex, indexEnd - dataIndex)
                            ' Trimming the dashes removes the separators left at the cut points,
                            ' and the join then puts back exactly one dash between pieces.
                            NewDataParsed = strReceiveValue.Trim("-".ToCharArray)
                            _ReceiveValueHexTemp &= "-" & NewDataParsed

                        End If
                        _ReceiveValueHexTemp = _ReceiveValueHexTemp.Trim("-".ToCharArray)
                        RaiseEvent Parsed(Me, _ReceiveValueHexTemp, OriginalData)
                    Else
                        'take until end because event is not fired
                        indexEnd = valueHex.Length - 0 'take fullstring
                        dataIndex = Math.Max(0, dataIndex)
                        Dim strReceiveValue As String
                        strReceiveValue = valueHex.Substring(dataIndex, indexEnd - dataIndex)
                        NewDataParsed = strReceiveValue.Trim("-".ToCharArray)
                        _ReceiveValueHexTemp &= "-" & NewDataParsed
                        _ReceiveValueHexTemp = _ReceiveValueHexTemp.Trim("-".ToCharArray)
                    End If
                End If
            End If

            ' Erased forces publishing even when the text is unchanged, so listeners see every
            ' step of a reply that is being reset or extended.
            If Erased = True OrElse _ReceiveValueHex <> _ReceiveValueHexTemp Then Me.ReceiveValueHex = _ReceiveValueHexTemp

            If Not String.IsNullOrEmpty(NewDataParsed) Then
                txtLastTest.Text = Me.ReceiveValue
            End If
        Loop While (Not String.IsNullOrEmpty(Me.ReceiveCommandStartHex)) AndAlso valueHex.IndexOf(Me.ReceiveCommandStartHex, ReceiveValueHexIndex + 1) >= 0
    End Sub

#Region "DependencyProperties"
    Public Shared ReadOnly IfsProperty As DependencyProperty =
        DependencyProperty.Register("Ifs", GetType(List(Of String)), GetType(ucCommandRow),
            New FrameworkPropertyMetadata(CType(Nothing, List(Of String)),
                New PropertyChangedCallback(AddressOf OnIfsChanged)))

    Property Ifs() As List(Of String)
        Get
            Return DirectCast(GetValue(IfsProperty), List(Of String))
        End Get
        Set(ByVal value As List(Of String))
            SetValue(IfsProperty, value)
        End Set
    End Property

    Private Shared Sub OnIfsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim source As ucCommandRow = CType(d, ucCommandRow)
        Dim oldIfs As List(Of String) = CType(e.OldValue, List(Of String))
        Dim newIfs As List(Of String) = source.Ifs
        source.OnIfsChanged(oldIfs, newIfs)
    End Sub
    Protected Overridable Sub OnIfsChanged(oldIfs As List(Of String), newIfs As List(Of String))
        ' A new Ifs list can mean new combo items, so the remembered entry is applied again.
        LoadIfWhenAvailable()
    End Sub

    Public Sub LoadIfWhenAvailable()
        LoadIfWhenAvailable(_LoadIfWhenAvailable)
    End Sub

    Public Sub LoadIfWhenAvailable(value As String)
        _LoadIfWhenAvailable = value
        Try
        Catch ex As Exception

        End Try

        ' An entry is only selected when one with exactly the remembered text exists; otherwise
        ' the name is kept for a later call.
        For i As Integer = 0 To cmbIfs.Items.Count - 1
            If cmbIfs.Items(i).ToString = _LoadIfWhenAvailable Then
                If Not String.IsNullOrEmpty(_LoadIfWhenAvailable) Then cmbIfs.SelectedItem = _LoadIfWhenAvailable
                Exit For
            End If
        Next
    End Sub

    Public Shared ReadOnly IsSelectedProperty As DependencyProperty =
        DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(ucCommandRow),
            New FrameworkPropertyMetadata(False,
                New PropertyChangedCallback(AddressOf OnIsSelectedChanged)))

    Property IsSelected() As Boolean
        Get
            Return CBool(GetValue(IsSelectedProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    Private Shared Sub OnIsSelectedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim source As ucCommandRow = CType(d, ucCommandRow)
        Dim oldIsSelected As Boolean = CBool(e.OldValue)
        Dim newIsSelected As Boolean = source.IsSelected
        source.OnIsSelectedChanged(oldIsSelected, newIsSelected)
    End Sub
    ''' <summary>
    ''' A selected row hides SelectorGrid and announces itself through Selected; clearing the
    ''' selection shows the grid again without any event.
    ''' </summary>
    Protected Overridable Sub OnIsSelectedChanged(oldIsSelected As Boolean, newIsSelected As Boolean)
        If newIsSelected Then
            SelectorGrid.Visibility = Windows.Visibility.Collapsed
            RaiseEvent Selected(Me)

        Else
            SelectorGrid.Visibility = Windows.Visibility.Visible

        End If
    End Sub

    Public Shared ReadOnly IndexProperty As DependencyProperty =
        DependencyProperty.Register("Index", GetType(Integer), GetType(ucCommandRow),
            New FrameworkPropertyMetadata(0))

    Property Index() As Integer
        Get
            Return CInt(GetValue(IndexProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(IndexProperty, value)
        End Set
    End Property

#End Region


    Private _Title As String = ""

    Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            If _Title = value Then Exit Property
            _Title = value
            RaisePropertyChanged("Title")
        End Set
    End Property

    Private _SendCommand As String = ""
    Property SendCommand() As String
        Get
            Return _SendCommand
        End Get
        Set(ByVal value As String)
            If _SendCommand = value Then Exit Property
            _SendCommand = value
            RaisePropertyChanged("SendCommand")
        End Set
    End Property


    Private _ReceiveCommandStart As String = ""
    ''' <summary>
    ''' Marker as ASCII bytes in the same dash-separated hex form as the data in Parse, so both can
    ''' be matched with plain string searches.
    ''' </summary>
    Private ReadOnly Property ReceiveCommandStartHex As String
        Get
            If _ReceiveCommandStart Is Nothing Then Return String.Empty
            Return System.Text.Encoding.ASCII.GetBytes(_ReceiveCommandStart).ToHex("-")
        End Get
    End Property
    Property ReceiveCommandStart() As String
        Get
            Return _ReceiveCommandStart
        End Get
        Set(ByVal value As String)
            If _ReceiveCommandStart = value Then Exit Property
            _ReceiveCommandStart = value
            RaisePropertyChanged("ReceiveCommandStart")
        End Set
    End Property

    Private _ReceiveCommandEnd As String = ""
    Private ReadOnly Property ReceiveCommandEndHex As String
        Get
            If _ReceiveCommandEnd Is Nothing Then Return String.Empty
            Return System.Text.Encoding.ASCII.GetBytes(_ReceiveCommandEnd).ToHex("-")
        End Get
    End Property
    Property ReceiveCommandEnd() As String
        Get
            Return _ReceiveCommandEnd
        End Get
        Set(ByVal value As String)
            If _ReceiveCommandEnd = value Then Exit Property
            _ReceiveCommandEnd = value
            RaisePropertyChanged("ReceiveCommandEnd")
        End Set
    End Property

    Private _ReceiveValueHex As String = ""
    ''' <summary>
    ''' Always stores the value and raises both notifications, even when it is unchanged. It then
    ''' decodes the hex as ASCII into ReceiveValue, whose setter converts it back and calls this
    ''' setter again only if the hex differs.
    ''' </summary>
    Property ReceiveValueHex() As String
        Get
            Return _ReceiveValueHex
        End Get
        Set(ByVal value As String)
            If _ReceiveValueHex <> value Or 1 = 1 Then
                _ReceiveValueHex = value
                RaisePropertyChanged("ReceiveValueHex")
                RaiseEvent ReceiveValueHexChanged(Me, _ReceiveValueHex)
            End If

            Dim bytes As Byte() = _ReceiveValueHex.FromHex("-")
            Dim NewReceiveValue As String = System.Text.Encoding.ASCII.GetString(bytes)
            If NewReceiveValue <> _ReceiveValue Or 1 = 1 Then ReceiveValue = NewReceiveValue
        End Set
    End Property

    Private _ReceiveValue As String = ""
    ''' <summary>
    ''' Always stores the value and notifies, then re-encodes it as ASCII hex. The inequality check
    ''' is what ends the mutual updates with ReceiveValueHex once both sides agree.
    ''' </summary>
    Property ReceiveValue As String
        Get
            Return _ReceiveValue
        End Get
        Set(value As String)
            If value <> _ReceiveValue Or 1 = 1 Then
                _ReceiveValue = value
                RaisePropertyChanged("ReceiveValue")
            End If

            Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(value)
            Dim NewReceiveValueHex As String = bytes.ToHex("-")
            If NewReceiveValueHex <> ReceiveValueHex Then ReceiveValueHex = NewReceiveValueHex
        End Set
    End Property
    ''' <summary>
    ''' Used for timer-driven runs: it sends like Execute and also flashes EllipseExecute, so
    ''' automatic runs can be told apart from manual ones that only flash RectExecute.
    ''' </summary>
    Sub ExecuteIf()
        Execute()
        Me.Dispatcher.BeginInvoke(
         Sub()
             Dim aStoryboard As Storyboard = DirectCast(Me.EllipseExecute.Resources("storyboardExecuteIfs"), Storyboard)
             aStoryboard.Stop()
             aStoryboard.Begin()
         End Sub)
    End Sub
    ''' <summary>
    ''' The send happens at once, while the animation is queued on the dispatcher. Stop before Begin
    ''' restarts a flash that is still running.
    ''' </summary>
    Private Sub Execute()
        RaiseEvent SendRequest(Me, SendCommand)
        Me.Dispatcher.BeginInvoke(
            Sub()
                Dim aStoryboard As Storyboard = DirectCast(Me.RectExecute.Resources("storyboardExecute"), Storyboard)
                aStoryboard.Stop()
                aStoryboard.Begin()
            End Sub)
    End Sub
    Private Sub ucTimer1_TimerTick(sender As Object, Interval As Integer) Handles ucTimer1.TimerTick
        ' Copies the timer's own interval back, so TimerInterval matches the interval that
        ' actually fired.
        TimerInterval = ucTimer1.Interval
        ExecuteIf()

    End Sub

    Private Sub LayoutRoot_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        IsSelected = True
    End Sub

    ''' <summary>
    ''' Focusing the title announces the row without setting IsSelected, so SelectorGrid stays
    ''' visible.
    ''' </summary>
    Private Sub txtTitle_GotFocus(sender As Object, e As RoutedEventArgs)
        RaiseEvent Selected(Me)
    End Sub


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        RectExecute.Opacity = 0
        ' Both indicators start invisible and appear only while their storyboards run. SetTarget
        ' binds each storyboard to its element so that Begin has something to animate.
        EllipseExecute.Opacity = 0
        Storyboard.SetTarget(DirectCast(RectExecute.Resources("storyboardExecute"), Storyboard), RectExecute)
        Storyboard.SetTarget(DirectCast(EllipseExecute.Resources("storyboardExecuteIfs"), Storyboard), EllipseExecute)

    End Sub

    Private Sub btnRun_Click(sender As Object, e As RoutedEventArgs)
        Execute()

    End Sub

    Private Sub cmbIfs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbIfs.SelectionChanged
        ' Remembers the user's pick so that LoadIfWhenAvailable can restore it after the items are
        ' reloaded.
        If Not cmbIfs.SelectedItem Is Nothing Then _LoadIfWhenAvailable = cmbIfs.SelectedItem.ToString
    End Sub

    Private Sub TextBox_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)

        Dim myTextBox As System.Windows.Controls.TextBox
        myTextBox = DirectCast(sender, System.Windows.Controls.TextBox)
        ' Each '*' takes 20 from the blue channel, shading the box toward yellow. For example, 3
        ' stars give blue 195, and 13 or more reach the 255 cap, leaving blue at 0 for pure
        ' yellow.
        If Not String.IsNullOrEmpty(myTextBox.Text) AndAlso myTextBox.Text.Contains("*") Then
            Dim value As Integer = 0
            value = myTextBox.Text.Length - myTextBox.Text.Replace("*", "").Length
            value *= 20
            value = Math.Min(255, value) 'not more then 255
            value = 255 - value
            myTextBox.Background = New SolidColorBrush(Color.FromArgb(255, 255, 255, CByte(value)))
        Else
            myTextBox.Background = Brushes.White
        End If

    End Sub


End Class
