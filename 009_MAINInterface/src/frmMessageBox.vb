''' <summary>
''' A reusable message window that shows text, an optional picture and an auto-hide countdown, and
''' can be called from any thread. ShowMessage moves onto the UI thread and stores the text and
''' delay in shared fields. It then starts a BackgroundWorker whose only work is a short sleep, and
''' the worker's completion handler calls ShowMessageNow to fill the text, start the countdown, size
''' the form and center it. Sizing reads a hidden helper label and keeps MaxLabelSize as a running
''' maximum until the form is hidden. Closing normally only hides the form unless AllowExit is set,
''' so the same instance is reused for later messages.
''' </summary>
Public Class frmMessageBox
    ''' <summary>
    ''' When true, calls to ShowMessage from another thread are queued without waiting; when false,
    ''' the caller blocks until the UI thread has handled the call.
    ''' </summary>
    Public UseBeginInvoke As Boolean
    Private UnvisibleTime As Integer
    ''' <summary>
    ''' When true, ShowMessageNow and CalcFormSizeNow do nothing, and FormClosing lets the form
    ''' really close instead of hiding it.
    ''' </summary>
    Public AllowExit As Boolean
    Public Event OkPressed(sender As Object)

    Private _MaxLabelHeight As Integer = 250
    Private _StandardLabelWidth As Integer = 350
    Private _MinimumSize As System.Drawing.Size
    Private _MaximumSize As System.Drawing.Size
    ''' <summary>
    ''' Starts at MinValue, so CenterForm skips centering until ShowPictureAsync moves this mark 60
    ''' seconds into the future.
    ''' </summary>
    Private LastScreenCenter As DateTime = DateTime.MinValue



    ''' <summary>
    ''' Grows only while the form is visible, so the form does not shrink between consecutive
    ''' messages; it is reset to Empty on hide and on timeout.
    ''' </summary>
    Private MaxLabelSize As Size = Size.Empty

    Public Sub New()
        InitializeComponent()
        Initialize_Load()
    End Sub

    Private _Message As String
    Private _Delay As Integer

    Private WithEvents BWShow As System.ComponentModel.BackgroundWorker

    Private Delegate Function GetTextDelegate() As String
    Private Delegate Sub NoArgDelegate()
    Private Delegate Sub ShowMessageDelegate(Message As String, AutoUnvisibleSeconds As Integer)

    Public ReadOnly Property Delay As Integer
        Get
            Return _Delay
        End Get
    End Property

    Public Property MessageTitle As String
        Get
            Return Me.Text
        End Get
        Set(value As String)
            Me.Text = value
        End Set
    End Property

    ''' <summary>
    ''' From another thread, this waits at most 1000 ms for the UI thread and returns an empty
    ''' string on timeout, on failure, or when the result is not a String.
    ''' </summary>
    Public Function GetMessage() As String
        If Me.InvokeRequired() Then

            Dim MyD As New GetTextDelegate(AddressOf GetMessage)


            'Wait for finish with timeout
            Dim res As System.IAsyncResult = Me.BeginInvoke(MyD)
            System.Threading.Thread.Sleep(0)
            If res.AsyncWaitHandle.WaitOne(1000) = False Then Return ""

            Dim RetValue As String = ""
            Try
                Dim objRetVal As Object = Me.EndInvoke(res)
                If TypeOf (objRetVal) Is String Then RetValue = DirectCast(objRetVal, String)
            Catch ex As Exception
                RetValue = ""
            End Try

            Return RetValue
        Else
            Return _Message
        End If
    End Function

    Public Sub MyCallbackMethod(ByVal ar As IAsyncResult)

    End Sub

    Public Sub ShowMessage(Message As String)
        ' Uses a default auto-hide delay of 10 seconds.
        ShowMessage(Message, 10)
    End Sub


    Public Sub ShowMessage(Message As String, AutoUnvisibleSeconds As Integer)

        If Me.InvokeRequired Then
            Dim d As New ShowMessageDelegate(AddressOf ShowMessage)
            If UseBeginInvoke = True Then
                Me.BeginInvoke(d, New Object() {Message, AutoUnvisibleSeconds})
            Else
                Me.Invoke(d, New Object() {Message, AutoUnvisibleSeconds})
            End If

            Exit Sub
        End If

        ' These fields are read when the worker completes, so a message stored while a worker is
        ' still running is the one that gets shown.
        Me._Message = Message
        Me._Delay = AutoUnvisibleSeconds
        If Me.BWShow IsNot Nothing Then
            If Me.BWShow.IsBusy = False Then
                Me.BWShow.RunWorkerAsync()
            Else
                ' A worker counts as stuck once more than 10 seconds have passed since the last
                ' completion, or since construction if none has completed yet; only then is it
                ' replaced.
                Dim since As Double = DateAndTime.Now.Subtract(Me._LastWorkingBW).TotalSeconds
                If since > 10 Then
                    ' Assigning to a WithEvents field moves the DoWork and RunWorkerCompleted
                    ' handlers to the new worker.
                    Me.BWShow = New System.ComponentModel.BackgroundWorker

                    Me.BWShow.RunWorkerAsync()
                Else
                    Debug.Print("BWshow is busy since " & since)
                End If
            End If
        Else
            Me.BWShow = New System.ComponentModel.BackgroundWorker

            Me.BWShow.RunWorkerAsync()
        End If
    End Sub

    Private Sub ShowMessageNow(Message As String, AutoUnvisibleSeconds As Integer)
        If AllowExit = True Then Exit Sub 'Can only happen within Threading !
        If Me.InvokeRequired Then
            Dim d As New ShowMessageDelegate(AddressOf ShowMessageNow)
            Me.Invoke(d, New Object() {Message, AutoUnvisibleSeconds})
            Exit Sub
        End If


        Try
            Me.Show()
        Catch
        End Try
        If Me.InvokeRequired Then
            Dim d As New ShowMessageDelegate(AddressOf ShowMessageNow)
            Me.Invoke(d, New Object() {Message, AutoUnvisibleSeconds})
            Exit Sub
        End If
        Me.Show()

        ' The hidden helper label receives the text so that its size can drive the layout; the
        ' visible rich text box copies its text.
        Me.lblMessageSizeHelper.Text = Message & Chr(13) & Chr(10)
        Me.rtb.Text = lblMessageSizeHelper.Text
        ' The abort button only makes sense while a countdown is active.
        Me.btnAbortClosing.Visible = AutoUnvisibleSeconds > 0
        Me.btnOK.Text = "&OK"
        Me.TimerUnvisible.Enabled = False
        If AutoUnvisibleSeconds > 0 Then
            UnvisibleTime = AutoUnvisibleSeconds
            If AutoUnvisibleSeconds > -1 Then
                ' Turning the timer off and on again restarts its interval, so a new message gets
                ' a full first tick.
                Me.TimerUnvisible.Enabled = False
                Me.TimerUnvisible.Enabled = True
            End If
        End If


        CalcFormSizeNow()

        CenterForm()

        ' Briefly setting TopMost pulls the window above other windows, then the previous setting
        ' is restored.
        Dim TM As Boolean = Me.TopMost
        Me.TopMost = True
        Me.TopMost = TM
    End Sub

    Private Sub CalcFormSizeNow()
        Dim PicHeight As Integer = 1
        Dim PicWidth As Integer = 1


        If AllowExit = True Then Exit Sub

        If Me.pic.Image Is Nothing Then
            PicHeight = 0
        Else
            ' Example: a 1600x900 image with a 1280-wide maximum gives PicWidth 1230 and PicHeight
            ' about 692.
            Dim PicAspectRatio As Single = Me.pic.Image.Width / Me.pic.Image.Height
            PicWidth = Me.pic.Image.Width
            PicWidth = Math.Min(_MaximumSize.Width - 50, PicWidth)


            PicHeight = CInt(PicWidth / PicAspectRatio)
        End If


        If MaxLabelSize.Width < Me.lblMessageSizeHelper.Width Then
            MaxLabelSize.Width = Me.lblMessageSizeHelper.Width
        End If

        If MaxLabelSize.Height < Me.lblMessageSizeHelper.Height Then
            MaxLabelSize.Height = Me.lblMessageSizeHelper.Height
        End If


        rtb.Location = lblMessageSizeHelper.Location
        rtb.Width = lblMessageSizeHelper.Width
        rtb.Height = lblMessageSizeHelper.Height + 50

        ' Example: label width 300 and Left 12 give 300 + 24 + 50 = 374, which lies within the 350
        ' minimum and the two-thirds-of-screen maximum.
        Dim fWidth As Integer = MaxLabelSize.Width + lblMessageSizeHelper.Left * 2
        fWidth += 50

        fWidth = Math.Max(fWidth, PicWidth)
        fWidth = myTrim(fWidth, _MinimumSize.Width, _MaximumSize.Width)
        Me.Width = fWidth



        ' The frame term adds the title bar and borders, because Height covers the whole window
        ' while the content is measured in client units.
        Dim fHeight As Integer = lblMessageSizeHelper.Height + PicHeight + GroupBoxButtons.Height + (Me.Height - Me.ClientSize.Height)
        fHeight += 50
        fHeight = myTrim(fHeight, _MinimumSize.Height, _MaximumSize.Height)
        Me.Height = fHeight

        ' Schedules a second sizing pass on the next timer tick, which disables itself after
        ' running once.
        If TimerCalcFormSize.Enabled = False Then
            TimerCalcFormSize.Enabled = True
        End If
    End Sub

    Private Delegate Sub ShowPictureDelegate(Img As System.Drawing.Image)
    Private Sub ShowPictureAsync(Img As System.Drawing.Image)
        Me.pic.Image = Img
        ' Placing the mark in the future makes the next CenterForm calls pass the 30-second check.
        LastScreenCenter = DateAndTime.Now.Add(TimeSpan.FromSeconds(60))
        CalcFormSizeNow()
        CenterForm()
    End Sub

    Public Sub ShowPicture(Img As System.Drawing.Image)
        If Me.InvokeRequired Then
            Dim d As New ShowPictureDelegate(AddressOf ShowPictureAsync)
            Me.Invoke(d, New Object() {Img})
        Else
            ShowPictureAsync(Img)
        End If
    End Sub

    Private _FileImage As System.Drawing.Image

    Public Sub ShowPicture(FileName As String)
        Dim fi As New System.IO.FileInfo(FileName)
        If fi.Exists = True Then
            Try
                Dim oldImage As System.Drawing.Image = _FileImage
                ' The loaded bitmap is copied and the source is disposed, so the form keeps only
                ' the copy. The previous image is disposed after the new one is shown. A missing
                ' file or a load error is ignored.
                Using src As New System.Drawing.Bitmap(fi.FullName)
                    _FileImage = New System.Drawing.Bitmap(src)
                End Using
                Me.ShowPicture(_FileImage)
                If oldImage IsNot Nothing Then oldImage.Dispose()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub CenterForm()
        ' Centering is done only if the last centering happened no more than 30 seconds ago, and
        ' each centering renews the mark.
        If DateAndTime.Now.Subtract(LastScreenCenter).TotalSeconds > 30 Then Exit Sub
        LastScreenCenter = DateAndTime.Now
        ' Example: a 1920-wide screen and a 600-wide form give Left = 660. Top never goes above
        ' 25.
        Me.Left = ((Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2)
        Me.Top = Math.Max(25, ((System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2))
    End Sub

    Private Sub TimerUnvisible_Tick(sender As Object, e As EventArgs) Handles TimerUnvisible.Tick
        ' The label is shown before decrementing, so a delay of 10 counts from 10s down to 0s and
        ' closes on the eleventh tick.
        Me.btnOK.Text = "&OK (" & Me.UnvisibleTime & "s)"
        Me.btnOK.Refresh()
        UnvisibleTime -= 1
        If UnvisibleTime < 0 Then
            Me.MaxLabelSize = Size.Empty
            pic.Image = Nothing


            Me.TimerUnvisible.Enabled = False
            ' Close is routed through FormClosing, which normally turns it into a hide.
            Me.Close()

        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Subscribers are notified before the form hides.
        RaiseEvent OkPressed(Me)
        Me.Close()
    End Sub


    Private Delegate Sub ClosingDelegate(sender As Object, e As FormClosingEventArgs)
    Private Sub frmMessageBox_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyClass.FormClosing
        If Me Is Nothing Then Exit Sub
        If Me.InvokeRequired = True Then
            Dim d As New ClosingDelegate(AddressOf frmMessageBox_FormClosing)
            Me.Invoke(d, New Object() {sender, e})
        Else
            Me.TimerUnvisible.Enabled = False
            ' Cancelling the close and hiding keeps the instance alive for reuse; an already
            ' hidden form or AllowExit lets the close proceed.
            If (Me.AllowExit = True) = False And Me.Visible = True Then
                e.Cancel = True

                Me.Visible = False
                Me.MaxLabelSize = Size.Empty
            End If
        End If
    End Sub


    Private Function myTrim(Val As Integer, Min As Integer, Max As Integer) As Integer
        ' Clamps Val into the range Min to Max, with Min winning if the two cross. For example,
        ' myTrim(200, 350, 1280) gives 350.
        Return Math.Max(Math.Min(Val, Max), Min)
    End Function

    Private Sub frmMessageBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    ''' <summary>
    ''' Runs from the constructor, so these limits are set before any message is shown.
    ''' </summary>
    Private Sub Initialize_Load()
        Me.lblMessageSizeHelper.Visible = False
        rtb.BackColor = lblMessageSizeHelper.BackColor
        rtb.ForeColor = lblMessageSizeHelper.ForeColor
        lblMessageSizeHelper.Padding = New Padding(12)

        rtb.BorderStyle = BorderStyle.None
        rtb.Font = lblMessageSizeHelper.Font

        _MinimumSize = New System.Drawing.Size(350, 180)
        ' Example: a 1920x1080 screen gives a maximum form size of 1280x720.
        _MaximumSize = New Drawing.Size(My.Computer.Screen.Bounds.Width / 3 * 2, My.Computer.Screen.Bounds.Height / 3 * 2)
        Me.lblMessageSizeHelper.BackColor = Color.Red

        Me.pic.SizeMode = PictureBoxSizeMode.Zoom
        Me.lblMessageSizeHelper.Location = rtb.Location
        ' Limits the helper label so that long text wraps within the form's maximum width and
        ' height.
        Me.lblMessageSizeHelper.MaximumSize = New Size(_MaximumSize.Width - Me.lblMessageSizeHelper.Left * 2, _MaximumSize.Height - (Me.Height - Me.ClientSize.Height))
        Me.pic.BackColor = Color.Transparent
    End Sub

    Private Sub TimerCalcFormSize_Tick(sender As Object, e As EventArgs) Handles TimerCalcFormSize.Tick
        CalcFormSizeNow()
        Me.TimerCalcFormSize.Enabled = False
    End Sub

    Private Sub btnAbortClosing_Click(sender As Object, e As EventArgs) Handles btnAbortClosing.Click
        ' The form then stays visible until OK is pressed.
        Me.TimerUnvisible.Stop()
        Me.btnAbortClosing.Visible = False
    End Sub

    Private Sub BWShow_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWShow.DoWork
        ' This sleep only delays the display by 100 ms; the real work happens in
        ' RunWorkerCompleted.
        System.Threading.Thread.Sleep(100)
    End Sub

    Dim _LastWorkingBW As DateTime = Now

    Private Sub BWShow_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWShow.RunWorkerCompleted
        ' Recorded so that ShowMessage can tell a finished worker from one that has been busy for
        ' over 10 seconds.
        _LastWorkingBW = Now
        Try
            Me.ShowMessageNow(_Message, _Delay)
        Catch ex As Exception

        End Try
        Try
            ' Processes pending window messages so that the newly shown form paints at once.
            Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub

End Class
