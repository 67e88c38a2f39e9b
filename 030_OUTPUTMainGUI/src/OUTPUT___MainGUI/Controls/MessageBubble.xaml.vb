' Shows a notification with an image, title and message that fades out and removes itself after a
' timeout. Assigning TimeOut starts a DispatcherTimer; on each tick the bubble either keeps
' polling every 100 ms while the mouse is over it, or locks itself, switches to the GoInvisible
' visual state and stops the timer. When that state's animation completes, the bubble removes
' itself from its parent Panel and invokes BubbleClosed. The close button sets a force flag and
' runs the same tick logic at once, skipping the hover check. The timer starts only when TimeOut
' is assigned.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Namespace OUTPUT___MainGUI.Controls
    Partial Public Class MessageBubble
#Region "Declarations"
        Private _closingTimer As New DispatcherTimer
        ''' <summary>
        ''' A public delegate field rather than an event, invoked only after the bubble has been
        ''' taken out of its parent Panel.
        ''' </summary>
        Public BubbleClosed As EventHandler

        ''' <summary>
        ''' Set once the fade has begun, so later close clicks are ignored.
        ''' </summary>
        Private _closingLock As Boolean = False
        Private _mouseEntered As Boolean
        ''' <summary>
        ''' Lets a close click bypass the hover wait in closingTimer_Tick.
        ''' </summary>
        Private _forceClose As Boolean

#End Region

#Region "Constructors"
        Public Sub New()
            Me.InitializeComponent()
            ' Wired only here; the other constructors chain through Me.New, so the handler is
            ' attached exactly once per instance.
            AddHandler Me._closingTimer.Tick, AddressOf closingTimer_Tick
        End Sub

        Public Sub New(imageSource As Uri, title As String, message As String)
            Me.New()

            Me.ImageSource = imageSource
            Me.Message = message
            Me.Title = title
        End Sub

        Public Sub New(imageSource As Uri, title As String, message As String, timeOut As TimeSpan)
            Me.New(imageSource, title, message)
            Me.TimeOut = timeOut
        End Sub

#End Region

#Region "Events"
        ''' <summary>
        ''' Stops the timer before calling the tick handler directly, so a pending tick cannot run
        ''' the closing steps a second time.
        ''' </summary>
        Private Sub fiClose_Clicked(sender As Object, e As RoutedEventArgs)

            If Me._closingLock Then
                Return
            End If

            Me._forceClose = True
            Me._closingTimer.[Stop]()
            closingTimer_Tick(Nothing, Nothing)

        End Sub
#End Region

#Region "DependencyProperties"

        ''' <summary>
        ''' The property-changed callback fires only when the value changes, so the "Message"
        ''' default is never copied into tblMessage by it.
        ''' </summary>
        Public Shared ReadOnly MessageProperty As DependencyProperty = DependencyProperty.Register("Message", GetType(String), GetType(MessageBubble), New PropertyMetadata("Message", New PropertyChangedCallback(AddressOf OnMessageChanged)))

        Public Property Message() As String
            Get
                Return CStr(GetValue(MessageProperty))
            End Get
            Set
                SetValue(MessageProperty, Value)
            End Set
        End Property

        Private Shared Sub OnMessageChanged(sender As Object, args As DependencyPropertyChangedEventArgs)
            Dim bubble = DirectCast(sender, MessageBubble)
            bubble.tblMessage.Text = CStr(args.NewValue)
        End Sub

        Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register("Title", GetType(String), GetType(MessageBubble), New PropertyMetadata(New PropertyChangedCallback(AddressOf OnTitleChanged)))

        Public Property Title() As String
            Get
                Return CStr(GetValue(TitleProperty))
            End Get
            Set
                SetValue(TitleProperty, Value)
            End Set
        End Property

        Private Shared Sub OnTitleChanged(sender As Object, args As DependencyPropertyChangedEventArgs)
            Dim bubble = DirectCast(sender, MessageBubble)
            bubble.tblTitle.Text = CStr(args.NewValue)
        End Sub

        Public Shared ReadOnly ImageSourceProperty As DependencyProperty = DependencyProperty.Register("ImageSource", GetType(Uri), GetType(MessageBubble), New PropertyMetadata(New Uri("/OUTPUT%20-%20MainGUI;component/Images/Okay.png", UriKind.Relative), New PropertyChangedCallback(AddressOf OnImageSourceChanged)))

        Public Property ImageSource() As Uri
            Get
                Return DirectCast(GetValue(ImageSourceProperty), Uri)
            End Get
            Set
                SetValue(ImageSourceProperty, Value)
            End Set
        End Property

        Private Shared Sub OnImageSourceChanged(sender As Object, args As DependencyPropertyChangedEventArgs)
            Dim bubble = DirectCast(sender, MessageBubble)
            bubble.imgInfoImage.Source = New BitmapImage(DirectCast(args.NewValue, Uri))
        End Sub

        ''' <summary>
        ''' The 10 second default is never passed to the timer by the callback, because the callback
        ''' runs only on a change.
        ''' </summary>
        Public Shared ReadOnly TimeOutProperty As DependencyProperty = DependencyProperty.Register("TimeOut", GetType(TimeSpan), GetType(MessageBubble), New PropertyMetadata(New TimeSpan(0, 0, 10), New PropertyChangedCallback(AddressOf OnTimeOutChanged)))

        Public Property TimeOut() As TimeSpan
            Get
                Dim ret As Object = GetValue(TimeOutProperty)
                Return If(ret Is Nothing, New TimeSpan(), DirectCast(ret, TimeSpan))
            End Get
            Set
                ' SetValue triggers OnTimeOutChanged only when the value differs; the two lines
                ' below restart the timer either way, so assigning the same timeout again still
                ' starts the countdown.
                SetValue(TimeOutProperty, Value)

                Me._closingTimer.Interval = Value
                Me._closingTimer.Start()
            End Set
        End Property

        Private Shared Sub OnTimeOutChanged(sender As Object, args As DependencyPropertyChangedEventArgs)
            Dim bubble = DirectCast(sender, MessageBubble)
            bubble.SetTimeOut(If(args.NewValue Is Nothing, New TimeSpan(), DirectCast(args.NewValue, TimeSpan)))
        End Sub

        ''' <summary>
        ''' Stop, then set Interval, then Start, so the countdown begins again from the full new
        ''' interval.
        ''' </summary>
        Private Sub SetTimeOut(timeOut As TimeSpan)
            Me._closingTimer.[Stop]()
            Me._closingTimer.Interval = timeOut
            Me._closingTimer.Start()
        End Sub

#End Region

#Region "Storyboard Events"
        Private Sub closingTimer_Tick(sender As Object, e As EventArgs)

            ' Hover polling: with a 10 second timeout and the mouse over the bubble at that tick,
            ' the interval drops to 100 ms and the check repeats until the mouse leaves; the next
            ' tick after that closes the bubble.
            If Me._mouseEntered AndAlso Me._forceClose = False Then
                Me._closingTimer.Interval = New TimeSpan(0, 0, 0, 0, 100)
                Return
            End If

            Me._closingLock = True

            ' Only the visual state changes here; removal from the parent happens in
            ' OnGoInvisible_Completed.
            VisualStateManager.GoToState(Me, "GoInvisible", True)
            Me._closingTimer.[Stop]()

        End Sub

        Private Sub OnGoInvisible_Completed(sender As Object, e As EventArgs)
            ' If the parent is not a Panel, the bubble stays in the tree and BubbleClosed is not
            ' invoked.
            If VisualTreeHelper.GetParent(Me) IsNot Nothing AndAlso TypeOf VisualTreeHelper.GetParent(Me) Is Panel Then
                Dim panel = DirectCast(VisualTreeHelper.GetParent(Me), Panel)
                panel.Children.Remove(Me)
                If BubbleClosed IsNot Nothing Then
                    BubbleClosed.Invoke(Me, Nothing)
                End If
            End If
        End Sub

        Private Sub OnGoVisible_Completed(sender As Object, e As EventArgs)

        End Sub

        ''' <summary>
        ''' Plays the entrance transition once the grid has loaded.
        ''' </summary>
        Private Sub grid_Loaded(sender As Object, e As RoutedEventArgs)
            VisualStateManager.GoToState(Me, "GoVisible", True)
        End Sub

        ''' <summary>
        ''' The enter and leave handlers only flip this flag, which closingTimer_Tick reads on its
        ''' next tick.
        ''' </summary>
        Private Sub UserControl_MouseEnter(sender As Object, e As MouseEventArgs)
            Me._mouseEntered = True
        End Sub

        Private Sub UserControl_MouseLeave(sender As Object, e As MouseEventArgs)
            Me._mouseEntered = False
        End Sub
#End Region
    End Class
End Namespace
