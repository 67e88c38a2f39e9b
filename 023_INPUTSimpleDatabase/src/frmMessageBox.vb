' Implements a reusable, non-modal message window that shows text and an optional picture, sizes
' itself to the content and can hide itself after a countdown. Callers on any thread use
' ShowMessage, which stores the text and delay and starts a short background wait. When that wait
' completes, the completion handler displays the latest stored message on the UI thread, so calls
' that arrive during the wait collapse into one display. A hidden label measures the text, and
' CalcFormSizeNow clamps the window between a fixed minimum and two thirds of the screen. Closing
' only hides the form unless AllowExit is set, so the same instance is reused.
Imports System.Drawing.Drawing2D

Public Class frmMessageBox
    ''' <summary>
    ''' Remaining countdown value; TimerUnvisible_Tick closes the form once it drops below zero.
    ''' </summary>
    Private UnvisibleTime As Integer
    ''' <summary>
    ''' When True, display requests are ignored and FormClosing lets the form really close instead
    ''' of hiding it.
    ''' </summary>
    Public AllowExit As Boolean

    Public Event OkPressed(sender As Object)

    Dim _MaxLabelHeight As Integer = 250
    Dim _StandardLabelWidth As Integer = 350

    Dim _MinimumSize As Size
    Dim _MaximumSize As Size

    ''' <summary>
    ''' CenterForm only moves the form when this lies within the last 30 seconds, so the starting
    ''' MinValue blocks centering until ShowPictureAsync pushes it 60 seconds ahead.
    ''' </summary>
    Dim LastScreenCenter As Date = Date.MinValue
    ''' <summary>
    ''' Largest label size seen since the form was last hidden, so the width doesn't shrink between
    ''' messages; reset on hide and when the countdown ends.
    ''' </summary>
    Dim MaxLabelSize As Size = Size.Empty

    ''' <summary>
    ''' Read on the UI thread when the background wait completes, so a later call overwrites text
    ''' still waiting to be shown.
    ''' </summary>
    Private _Message As String
    Private _FileBitmap As Bitmap

    ''' <summary>
    ''' Created lazily in ShowMessage; because it is WithEvents, a newly assigned worker gets the
    ''' DoWork and RunWorkerCompleted handlers.
    ''' </summary>
    Private WithEvents BWShow As System.ComponentModel.BackgroundWorker

#Region "Properties"
    Private _Delay As Integer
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
    ''' From another thread it marshals to the UI thread and waits up to one second; it returns an
    ''' empty string if EndInvoke throws or the result isn't a string.
    ''' </summary>
    Public Function GetMessage() As String
        If Me.InvokeRequired Then
            Dim d As New GetTextDelegate(AddressOf GetMessage)
            Dim ar As IAsyncResult = Me.BeginInvoke(d)
            Threading.Thread.Sleep(0)
            ar.AsyncWaitHandle.WaitOne(1000)
            Dim iAnswer As String = ""
            Try
                Dim Returnval As Object = Me.EndInvoke(ar)
                If TypeOf Returnval Is String Then
                    iAnswer = Returnval
                End If
            Catch ex As Exception
                iAnswer = ""
            End Try
            Return iAnswer
        Else
            Return _Message
        End If
    End Function
#End Region


    Private Delegate Function GetTextDelegate() As String
    Private Delegate Sub NoArgDelegate()
    'begin invoke
    Public Sub MyCallbackMethod(ByVal ar As IAsyncResult)
    End Sub

    Public Sub ShowMessage(Message As String)
        ShowMessage(Message, 10)
    End Sub

    ''' <summary>
    ''' Time the worker last finished; a busy worker that hasn't finished for over 10 seconds gets
    ''' replaced.
    ''' </summary>
    Dim _LastWorkingBW As Date = Now

    Private Delegate Sub ShowMessageDelegate(Message As String, AutoUnvisibleSeconds As Integer)
    ''' <summary>
    ''' When True, cross-thread ShowMessage calls return without waiting for the UI thread.
    ''' </summary>
    Public UseBeginInvoke As Boolean
    Public Sub ShowMessage(Message As String, AutoUnvisibleSeconds As Integer)
        If Me.InvokeRequired Then
            Dim d As New ShowMessageDelegate(AddressOf ShowMessage)
            If UseBeginInvoke Then
                Me.BeginInvoke(d, Message, AutoUnvisibleSeconds)
            Else
                Me.Invoke(d, Message, AutoUnvisibleSeconds)
            End If
        Else
            _Message = Message
            _Delay = AutoUnvisibleSeconds

            ' An idle worker is reused, and a missing one is created. A busy worker that finished
            ' within the last 10 seconds just picks up the new text when it completes. For
            ' example, a call 2 seconds after the last completion while the worker is busy only
            ' updates _Message and _Delay.
            If BWShow IsNot Nothing AndAlso Not BWShow.IsBusy Then
                BWShow.RunWorkerAsync()
            Else
                If BWShow Is Nothing OrElse Now.Subtract(_LastWorkingBW).TotalSeconds > 10 Then
                    BWShow = New System.ComponentModel.BackgroundWorker()
                    BWShow.RunWorkerAsync()
                End If
            End If

        End If
    End Sub
    Private Sub ShowMessageNow(Message As String, AutoUnvisibleSeconds As Integer)
        If AllowExit Then Exit Sub
        If Me.InvokeRequired Then
            Dim d As New ShowMessageDelegate(AddressOf ShowMessageNow)
            Me.Invoke(d, Message, AutoUnvisibleSeconds)
        Else
            Try
                Me.Show()
            Catch ex As Exception

            End Try

            If Me.InvokeRequired Then
                Dim d As New ShowMessageDelegate(AddressOf ShowMessageNow)
                Me.Invoke(d, Message, AutoUnvisibleSeconds)
            Else
                Me.Show()

                ' The label's size drives layout; the rich text box only mirrors its text.
                lblMessageSizeHelper.Text = Message & vbNewLine
                rtb.Text = lblMessageSizeHelper.Text


                ' The abort button is offered only during a countdown; a zero or negative delay
                ' keeps the form open until OK is pressed.
                btnAbortClosing.Visible = AutoUnvisibleSeconds > 0

                btnOK.Text = "&OK"

                If AutoUnvisibleSeconds > 0 Then
                    UnvisibleTime = AutoUnvisibleSeconds

                    If AutoUnvisibleSeconds > -1 Then
                        TimerUnvisible.Enabled = False
                        ' Disabling and then re-enabling restarts the interval, so the first tick
                        ' comes a full interval later.
                        TimerUnvisible.Enabled = True

                    End If
                Else
                    TimerUnvisible.Enabled = False
                End If


                ' Size is computed before centering because CenterForm uses the final Width and
                ' Height.
                CalcFormSizeNow()

                CenterForm()

                'Do not let this form go behind another form
                'rather play with TopMost
                Dim TopM As Boolean = Me.TopMost
                Me.TopMost = True
                Me.TopMost = TopM

            End If

        End If
    End Sub

    ''' <summary>
    ''' Clamps Val into Min..Max, e.g. myTrim(200, 350, 1280) gives 350; if Min exceeds Max, Min
    ''' wins.
    ''' </summary>
    Private Function myTrim(Val As Integer, Min As Integer, Max As Integer) As Integer
        Return Convert.ToInt32(Math.Max(Math.Min(Val, Max), Min))
    End Function

    Private Sub CalcFormSizeNow()
        Dim ImgHei As Integer = 1
        Dim ImgWid As Integer = 1

        If AllowExit Then Exit Sub

        If pic.Image Is Nothing Then
            ImgHei = 0
        Else

            'rechne Seitenverhältnis aus
            Dim Seitenverhältnis As Single = pic.Image.Width / pic.Image.Height
            ImgWid = pic.Image.Width
            ' A 1600x900 image with a 1280 maximum gives ImgWid 1230 and ImgHei 1230/1.778,
            ' rounded to 692.
            ImgWid = Math.Min(_MaximumSize.Width - 50, ImgWid)
            ImgHei = ImgWid / Seitenverhältnis
        End If

        If MaxLabelSize.Width < lblMessageSizeHelper.Width Then MaxLabelSize.Width = lblMessageSizeHelper.Width
        If MaxLabelSize.Height < lblMessageSizeHelper.Height Then MaxLabelSize.Height = lblMessageSizeHelper.Height


        'rtb verwenden statt Label
        rtb.Location = lblMessageSizeHelper.Location
        rtb.Width = lblMessageSizeHelper.Width
        rtb.Height = lblMessageSizeHelper.Height + 50

        ' Width is the widest label seen, plus the label's left margin on both sides and 50
        ' pixels, widened to fit the image.
        Dim iWidth As Integer = MaxLabelSize.Width + lblMessageSizeHelper.Left * 2 + 50
        iWidth = Math.Max(iWidth, ImgWid)
        iWidth = myTrim(iWidth, _MinimumSize.Width, _MaximumSize.Width)

        Me.Width = iWidth
        ' Adds the title bar and border (outer minus client height) and 50 pixels of slack.
        Dim iHeight As Integer = lblMessageSizeHelper.Height + ImgHei + GroupBoxButtons.Height + (Me.Height - Me.ClientSize.Height) + 50
        iHeight = myTrim(iHeight, _MinimumSize.Height, _MaximumSize.Height)
        Me.Height = iHeight

        ' TimerCalcFormSize's tick runs one more sizing pass and then disables itself.
        If TimerCalcFormSize.Enabled = False Then TimerCalcFormSize.Enabled = True
    End Sub

    Private Delegate Sub ShowPictureDelegate(Img As Image)
    Public Sub ShowPicture(Img As Image)
        If Me.InvokeRequired Then
            Dim d As New ShowPictureDelegate(AddressOf ShowPictureAsync)
            Me.Invoke(d, Img)
        Else
            ShowPictureAsync(Img)
        End If
    End Sub
    Private Sub ShowPictureAsync(Img As Image)
        pic.Image = Img
        ' Setting this 60 seconds ahead makes CenterForm run now, and again on calls within 30
        ' seconds of its last run.
        LastScreenCenter = Now.Add(TimeSpan.FromSeconds(60))
        CalcFormSizeNow()
        CenterForm()
    End Sub
    Public Sub ShowPicture(FileName As String)
        Dim FI As New IO.FileInfo(FileName)
        If FI.Exists = False Then Exit Sub
        Try
            Dim OldBitmap As Bitmap = _FileBitmap
            ' Copying into a new Bitmap and disposing the file-backed one releases the file, which
            ' GDI+ keeps open for a bitmap loaded from it.
            Using FileBmp As New Bitmap(FI.FullName)
                _FileBitmap = New Bitmap(FileBmp)
            End Using
            ShowPicture(_FileBitmap)
            ' The old bitmap is disposed only after the picture box holds the new one; errors
            ' leave the current picture in place.
            If OldBitmap IsNot Nothing Then OldBitmap.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CenterForm()
        If Now.Subtract(LastScreenCenter).TotalSeconds > 30 Then Exit Sub
        LastScreenCenter = Now
        Me.Left = (Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2
        ' The top edge never goes above 25 pixels.
        Me.Top = Math.Max(25, (Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2)
    End Sub

    Private Sub TimerUnvisible_Tick(sender As Object, e As EventArgs) Handles TimerUnvisible.Tick
        ' The value is shown before the decrement, so a delay of 3 shows 3, 2, 1, 0 and closes on
        ' the fourth tick.
        btnOK.Text = "&OK (" & UnvisibleTime & "s)"
        btnOK.Refresh()
        UnvisibleTime -= 1
        If UnvisibleTime < 0 Then
            MaxLabelSize = Size.Empty
            pic.Image = Nothing
            TimerUnvisible.Enabled = False
            Me.Close()
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        RaiseEvent OkPressed(Me)
        Me.Close()
    End Sub
    Private Delegate Sub ClosingDelegate(sender As Object, e As FormClosingEventArgs)
    Private Sub frmMessageBox_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Me Is Nothing Then Exit Sub
        If Me.InvokeRequired Then
            Dim d As New ClosingDelegate(AddressOf frmMessageBox_FormClosing)
            Me.Invoke(d, sender, e)
        Else
            TimerUnvisible.Enabled = False
            ' Closing is turned into hiding so the instance survives; with AllowExit set, the
            ' close proceeds and only the countdown stops.
            If AllowExit = False And Me.Visible Then
                e.Cancel = True
                Me.Visible = False
                MaxLabelSize = Size.Empty
            End If
        End If
    End Sub


    Private Sub frmMessageBox_Load(sender As Object, e As EventArgs) Handles Me.Load
    End Sub

    Private Sub Initialize_Load()
        lblMessageSizeHelper.Visible = False
        ' The rich text box copies the label's colors before the label is turned red, which never
        ' shows because the label is hidden.
        rtb.BackColor = lblMessageSizeHelper.BackColor
        rtb.ForeColor = lblMessageSizeHelper.ForeColor
        lblMessageSizeHelper.Padding = New Padding(12)
        rtb.BorderStyle = BorderStyle.None
        rtb.Font = lblMessageSizeHelper.Font

        _MinimumSize = New Size(350, 180)
        ' For example, a 1920x1080 screen gives a 1280x720 maximum.
        _MaximumSize = New Size(My.Computer.Screen.Bounds.Width / 3 * 2, My.Computer.Screen.Bounds.Height / 3 * 2)


        lblMessageSizeHelper.BackColor = Color.Red

        pic.SizeMode = PictureBoxSizeMode.Zoom

        lblMessageSizeHelper.Location = rtb.Location
        ' Bounding the label keeps the measured text within the maximum form size, less the side
        ' margins and the window frame.
        lblMessageSizeHelper.MaximumSize = New Size(_MaximumSize.Width - lblMessageSizeHelper.Left * 2, _MaximumSize.Height - (Me.Height - Me.ClientSize.Height))

        pic.BackColor = Color.Transparent
    End Sub
    Private Sub TimerCalcFormSize_Tick(sender As Object, e As EventArgs) Handles TimerCalcFormSize.Tick
        CalcFormSizeNow()
        TimerCalcFormSize.Enabled = False
    End Sub

    Private Sub btnAbortClosing_Click(sender As Object, e As EventArgs) Handles btnAbortClosing.Click
        ' The form then stays open until OK, and the OK text keeps the last shown count.
        TimerUnvisible.Stop()
        btnAbortClosing.Visible = False
    End Sub

    Private Sub BWShow_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWShow.DoWork
        ' This 100 ms wait runs off the UI thread and delays the display, so rapid calls coalesce.
        Threading.Thread.Sleep(100)
    End Sub

    Private Sub BWShow_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWShow.RunWorkerCompleted
        ' Runs on the UI thread, which started the worker because ShowMessage marshals there
        ' first; display errors are swallowed.
        _LastWorkingBW = Now

        Try
            ShowMessageNow(_Message, _Delay)
        Catch ex As Exception

        End Try

        Try
            Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialize_Load()
    End Sub
End Class
