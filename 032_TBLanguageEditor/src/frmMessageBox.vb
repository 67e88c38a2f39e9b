''' <summary>
''' Shows a text message, and optionally a picture, in one reusable window that hides itself instead
''' of closing unless AllowExit is set. ShowMessage stores the text and delay in fields and starts a
''' BackgroundWorker that only sleeps. Its completion handler passes those fields to ShowMessageNow,
''' which fills the controls, starts the countdown, sizes the form and may center it. TimerUnvisible
''' counts down on the OK button and then closes the form, and FormClosing turns that into a hide.
''' MaxLabelSize keeps the widest and tallest label seen since the last hide, so the form's width
''' does not shrink between messages.
''' </summary>
Public Class frmMessageBox
    ''' <summary>
    ''' Seconds left on the countdown. The form closes once this drops below zero.
    ''' </summary>
    Dim UnvisibleTime As Integer


    ''' <summary>
    ''' When True, FormClosing lets the form really close, and ShowMessageNow and CalcFormSizeNow
    ''' return at once.
    ''' </summary>
    Public AllowExit As Boolean
    Public Event OkPressed(ByVal sender As Object)
    Dim _MaxLabelHeight As Integer = 250
    Dim _StandardLabelWidth As Integer = 350
    Dim _MinimumSize As System.Drawing.Size
    Dim _MaximumSize As System.Drawing.Size
    ''' <summary>
    ''' CenterForm only moves the form if it is called within 30 seconds of this time. At
    ''' Date.MinValue nothing is centered until ShowPictureAsync pushes the time into the future.
    ''' </summary>
    Dim LastScreenCenter As Date = Date.MinValue
    ''' <summary>
    ''' Empty means no message has been measured since the last hide. Both dimensions only grow
    ''' until they are reset.
    ''' </summary>
    Dim MaxLabelSize As System.Drawing.Size = Drawing.Size.Empty

    Private WithEvents BWShow As System.ComponentModel.BackgroundWorker

    Dim _Message As String
    Dim _Delay As Integer
    ''' <summary>
    ''' Time the last worker finished. ShowMessage starts a replacement worker if a busy one has not
    ''' finished for over 10 seconds.
    ''' </summary>
    Dim _LastWorkingBW As Date = Now

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        Initialize_Load()
    End Sub

    Public ReadOnly Property Delay As Integer
        Get
            Return _Delay
        End Get
    End Property
    Public Property MessageTitle As String
        Get
            Return MyBase.Text

        End Get
        Set(value As String)
            MyBase.Text = value
        End Set
    End Property

    Public UseBeginInvoke As Boolean
    Private Delegate Function GetTextDelegate() As String

    ''' <summary>
    ''' Off the UI thread, posts itself to the UI thread and waits up to one second. EndInvoke then
    ''' waits for the result, and any exception yields an empty string.
    ''' </summary>
    Public Function GetMessage() As String
        If Me.InvokeRequired Then
            Dim d As New GetTextDelegate(AddressOf GetMessage)
            Dim IaR As IAsyncResult = Me.BeginInvoke(d)
            System.Threading.Thread.Sleep(0)
            IaR.AsyncWaitHandle.WaitOne(1000)
            Dim Ret As String = ""
            Try
                Dim Res As Object = Me.EndInvoke(IaR)
                If TypeOf Res Is String Then
                    Ret = CType(Res, String)
                End If
            Catch ex As Exception
                Ret = ""
            End Try
            Return Ret
        Else
            Return _Message
        End If
    End Function

    Public Sub MyCallbackMethod(ByVal ar As System.IAsyncResult)
    End Sub

    Public Sub ShowMessage(ByVal Message As String)
        ShowMessage(Message, 10)
    End Sub

    Private Delegate Sub ShowMessageDelegate(ByVal Message As String, ByVal AutoUnvisibleSeconds As Integer)
    ''' <summary>
    ''' If the worker is busy and finished less than 10 seconds ago, no worker is started. The
    ''' running one reads _Message and _Delay when it completes, so it still shows the latest text.
    ''' </summary>
    Public Sub ShowMessage(ByVal Message As String, ByVal AutoUnvisibleSeconds As Integer)
        If Me.InvokeRequired Then

            Dim d As New ShowMessageDelegate(AddressOf ShowMessage)
            If UseBeginInvoke Then
                Me.BeginInvoke(d, New Object() {Message, AutoUnvisibleSeconds})
            Else
                Me.Invoke(d, New Object() {Message, AutoUnvisibleSeconds})
            End If
        Else
            _Message = Message
            _Delay = AutoUnvisibleSeconds
            If BWShow Is Nothing OrElse BWShow.IsBusy Then
                If (BWShow Is Nothing OrElse Now.Subtract(_LastWorkingBW).TotalSeconds > 10) Then
                    ' Assigning the WithEvents field hooks the DoWork and RunWorkerCompleted
                    ' handlers to the new worker.
                    BWShow = New System.ComponentModel.BackgroundWorker()
                    BWShow.RunWorkerAsync()
                End If
            Else
                BWShow.RunWorkerAsync()
            End If
        End If
    End Sub

    Private Delegate Sub NoArgDelegate()

    Private Sub ShowMessageNow(ByVal Message As String, ByVal AutoUnvisibleSeconds As Integer)
        If AllowExit Then Exit Sub
        If Me.InvokeRequired Then

            Dim d As New ShowMessageDelegate(AddressOf ShowMessageNow)
            Me.Invoke(d, New Object() {Message, AutoUnvisibleSeconds})
        Else
            Try
                Me.Show()
            Catch

            End Try
            If Me.InvokeRequired Then

                Dim d As New ShowMessageDelegate(AddressOf ShowMessageNow)
                Me.Invoke(d, New Object() {Message, AutoUnvisibleSeconds})
            Else

                Me.Show()

                ' The helper label's size is what CalcFormSizeNow measures. The trailing line
                ' break adds one line of room.
                lblMessageSizeHelper.Text = Message & vbCrLf
                rtb.Text = lblMessageSizeHelper.Text
                btnAbortClosing.Visible = AutoUnvisibleSeconds > 0

                btnOK.Text = "&OK"

                If AutoUnvisibleSeconds > 0 Then
                    UnvisibleTime = AutoUnvisibleSeconds

                    If AutoUnvisibleSeconds > -1 Then
                        ' Disabling before enabling restarts the interval, so a new message gets
                        ' its full first second.
                        TimerUnvisible.Enabled = False
                        TimerUnvisible.Enabled = True
                    End If
                Else
                    TimerUnvisible.Enabled = False
                End If
                CalcFormSizeNow()
                CenterForm()

                ' Toggling TopMost brings the window to the front without leaving it topmost.
                Dim BoolVal As Boolean = Me.TopMost
                Me.TopMost = True
                Me.TopMost = BoolVal
            End If
        End If
    End Sub

    Private Sub CalcFormSizeNow()
        If AllowExit Then Exit Sub
        Dim Height, PW, PH As Integer
        PH = 1
        PW = 1

        ' Without a picture it takes no height. With a picture, its width is capped at 50 less
        ' than the maximum width and its height keeps the aspect ratio. For example, an 800x400
        ' image with a maximum width of 650 gives PW 600 and PH 300.
        If pic.Image Is Nothing Then
            PH = 0
        Else
            Dim I As Single = pic.Image.Width / pic.Image.Height
            PW = pic.Image.Width
            PW = Math.Min(_MaximumSize.Width - 50, PW)
            PH = PW / I
        End If


        If MaxLabelSize.Width < lblMessageSizeHelper.Width Then MaxLabelSize.Width = lblMessageSizeHelper.Width
        If MaxLabelSize.Height < lblMessageSizeHelper.Height Then MaxLabelSize.Height = lblMessageSizeHelper.Height
        rtb.Location = lblMessageSizeHelper.Location
        rtb.Width = lblMessageSizeHelper.Width
        rtb.Height = lblMessageSizeHelper.Height + 50
        ' Width is the widest label seen, plus the label's left margin on both sides, plus 50, and
        ' at least the picture width.
        Dim Width = MaxLabelSize.Width + lblMessageSizeHelper.Left * 2 + 50
        Width = Math.Max(Width, PW)
        Width = myTrim(Width, _MinimumSize.Width, _MaximumSize.Width)
        Me.Width = Width

        ' Height stacks the label, the picture, the button group and the window frame and title
        ' bar, plus 50.
        Height = lblMessageSizeHelper.Height + PH + GroupBoxButtons.Height + (Me.Height - Me.ClientSize.Height) + 50


        Height = myTrim(Height, _MinimumSize.Height, _MaximumSize.Height)
        Me.Height = Height
        ' Schedules one more sizing pass once the layout has settled.
        If TimerCalcFormSize.Enabled = False Then TimerCalcFormSize.Enabled = True
    End Sub

    Private Delegate Sub ShowPictureDelegate(ByVal Img As Drawing.Image)
    Public Sub ShowPicture(ByVal Img As Image)
        If Me.InvokeRequired Then
            Dim d As New ShowPictureDelegate(AddressOf ShowPictureAsync)
            Me.Invoke(d, New Object() {Img})
        Else
            ShowPictureAsync(Img)
        End If
    End Sub
    Private Sub ShowPictureAsync(ByVal Img As Image)
        pic.Image = Img
        ' A time in the future makes CenterForm's 30-second check pass, so pictures get centered.
        LastScreenCenter = Now.Add(TimeSpan.FromSeconds(60))
        CalcFormSizeNow()
        CenterForm()
    End Sub
    ''' <summary>
    ''' A missing file or an image that fails to load is silently ignored.
    ''' </summary>
    Public Sub ShowPicture(ByVal FileName As String)

        Dim fi As New IO.FileInfo(FileName)
        If Not fi.Exists Then Exit Sub
        Try
            ShowPicture(New Bitmap(fi.FullName))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub CenterForm()
        If Now.Subtract(LastScreenCenter).TotalSeconds > 30 Then Exit Sub
        LastScreenCenter = Now

        ' Centers on the primary screen, keeping the top at least 25 pixels from the edge.
        Me.Left = (Windows.Forms.Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2
        Me.Top = Math.Max(25, (Windows.Forms.Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2)

    End Sub

    ''' <summary>
    ''' With a delay of 3 the caption shows 3, 2, 1, 0, and the form closes on the tick that takes
    ''' the count to -1.
    ''' </summary>
    Private Sub TimerUnvisible_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerUnvisible.Tick
        btnOK.Text = "&OK (" & UnvisibleTime & "s)"
        btnOK.Refresh()
        UnvisibleTime -= 1
        If UnvisibleTime < 0 Then
            ' Clears the measurements and picture so the next message is sized fresh.
            MaxLabelSize = Drawing.Size.Empty
            pic.Image = Nothing
            TimerUnvisible.Enabled = False

            ' Goes through FormClosing, which hides instead of closing unless AllowExit is set.
            Me.Close()
        End If
    End Sub


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        RaiseEvent OkPressed(Me)
        Me.Close()
    End Sub

    Private Delegate Sub ClosingDelegate(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
    Private Sub frmMessageBox_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'eigentlich sollte ein Form schliessen, bei einem Reshow ist er aber noch nicht zugewiesen...
        If Me Is Nothing Then Exit Sub
        If Me.InvokeRequired Then

            Dim d As New ClosingDelegate(AddressOf frmMessageBox_FormClosing)
            Me.Invoke(d, New Object() {sender, e})
        Else
            Me.TimerUnvisible.Enabled = False
            ' Cancels the close and hides the form, so the same instance can be shown again.
            If AllowExit = False And Me.Visible Then
                e.Cancel = True
                Me.Visible = False
                MaxLabelSize = Drawing.Size.Empty
            End If

        End If
    End Sub


    ''' <summary>
    ''' Clamps Val to Min..Max. Max is applied first, so Min wins if Min is greater than Max.
    ''' </summary>
    Private Function myTrim(ByVal Val As Integer, ByVal Min As Integer, ByVal Max As Integer) As Integer
        Return Convert.ToInt32(Math.Max(Math.Min(Val, Max), Min))
    End Function

    Private Sub frmMessageBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub TimerCalcFormSize_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerCalcFormSize.Tick
        ' The timer is already enabled here, so CalcFormSizeNow leaves it on and the next line
        ' stops it. That gives exactly one extra pass.
        CalcFormSizeNow()
        TimerCalcFormSize.Enabled = False
    End Sub


    Private Sub btnAbortClosing_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbortClosing.Click
        ' Stops the countdown. The form then stays visible until OK is pressed, and the caption
        ' keeps its last count.
        TimerUnvisible.Stop()
        btnAbortClosing.Visible = False
    End Sub

    Private Sub BWShow_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWShow.DoWork
        ' The worker only delays. The real display happens in the completion handler.
        System.Threading.Thread.Sleep(100)
    End Sub

    Private Sub BWShow_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWShow.RunWorkerCompleted
        _LastWorkingBW = Now

        Try
            ' ShowMessageNow marshals to the UI thread itself if needed. Errors are swallowed so a
            ' failed display cannot break the caller.
            ShowMessageNow(_Message, _Delay)
        Catch ex As Exception

        End Try
        Try
            ' Processes pending messages so the shown window paints immediately.
            Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub
End Class
