' An About page that reports application, assembly and machine details and offers a few actions on
' that report. On Loaded, CreateInfos builds a tab-aligned text report into txtData, the
' executable's associated icon becomes ApplicationLogo, and assembly attributes fill the title,
' company, description and version boxes. Email, Website and MoreText are dependency properties
' that default to empty strings. Right-clicking the email or website box opens a mail or browser
' link, and the mail body carries the txtData report. The buttons copy the report, save a screen
' capture, or raise OkPressed and then navigate back.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports AlteTro.TB.FileSystem.modFileSystem
Imports AlteTro.TB.Imaging.modImaging
Imports AlteTro.TB.Imaging.WPF
Imports AlteTro.TB.Web.WPF


Partial Public Class PageGlobalAbout

#Region "Events"
    Public Event OkPressed()
#End Region

#Region "Members"
    ''' <summary>
    ''' The empty-string default means the getters return "" rather than Nothing until set, so the
    ''' Contains calls in the right-click handlers do not meet a null string.
    ''' </summary>
    Public Shared ReadOnly EmailProperty As DependencyProperty = DependencyProperty.Register("Email", GetType(String), GetType(PageGlobalAbout), New FrameworkPropertyMetadata(""))
    Public Shared ReadOnly WebsiteProperty As DependencyProperty = DependencyProperty.Register("Website", GetType(String), GetType(PageGlobalAbout), New FrameworkPropertyMetadata(""))
    Public Shared ReadOnly MoreTextProperty As DependencyProperty = DependencyProperty.Register("MoreText", GetType(String), GetType(PageGlobalAbout), New FrameworkPropertyMetadata(""))

    ''' <summary>
    ''' Registered under the name "ApplicationLogo", not the field's name. The default BitmapImage
    ''' lives in the metadata, so every page instance starts with that same object until Loaded
    ''' replaces it.
    ''' </summary>
    Public Shared ReadOnly ImageSourceProperty As DependencyProperty = DependencyProperty.Register("ApplicationLogo", GetType(ImageSource), GetType(PageGlobalAbout), New FrameworkPropertyMetadata(New BitmapImage(GetNavigationUri("/Images/About.png"))))
    Public Shared ReadOnly TrademarkLogoProperty As DependencyProperty = DependencyProperty.Register("TrademarkLogo", GetType(ImageSource), GetType(PageGlobalAbout), New FrameworkPropertyMetadata(Nothing))
#End Region

#Region "Properties"
    Public Property Email() As String
        Get
            Return CStr(GetValue(EmailProperty))
        End Get
        Set(value As String)
            SetValue(EmailProperty, value)
        End Set
    End Property
    Public Property Website() As String
        Get
            Return CStr(GetValue(WebsiteProperty))
        End Get
        Set(value As String)
            SetValue(WebsiteProperty, value)
        End Set
    End Property
    Public Property MoreText() As String
        Get
            Return CStr(GetValue(MoreTextProperty))
        End Get
        Set(value As String)
            SetValue(MoreTextProperty, value)
        End Set
    End Property
    Public Property ApplicationLogo() As ImageSource
        Get
            Return CType(GetValue(ImageSourceProperty), ImageSource)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(ImageSourceProperty, value)
        End Set
    End Property
    Public Property TrademarkLogo() As ImageSource
        Get
            Return CType(GetValue(TrademarkLogoProperty), ImageSource)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(TrademarkLogoProperty, value)
        End Set
    End Property
#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub
#End Region

#Region "Methods"
    Private Function CreateInfos() As String

        Dim res As New StringBuilder
        ' Two tabs separate each label from its value, so the values line up in roughly one column
        ' in txtData.
        Dim template As String = ControlChars.Tab + ControlChars.Tab

        'Append from txt
        On Error Resume Next
        ' AppPath and the file name are joined with no separator added. When the file exists, its
        ' whole text goes at the very top of the report.
        Dim f As New FileInfo(TB.SystemMain.modSystem.AppPath() + "partner.txt")
        If f.Exists Then
            Dim s As String = My.Computer.FileSystem.ReadAllText(f.FullName)
            res.AppendLine(s)
        End If

        'Infos
        res.AppendLine("Application: " + template + My.Application.Info.Title)
        res.AppendLine("Trademark: " + template + My.Application.Info.Trademark)
        res.AppendLine("Assembly: " + template + My.Application.Info.Version.ToString)
        res.AppendLine("Company: " + template + My.Application.Info.CompanyName)
        res.AppendLine("Copyright: " + template + My.Application.Info.Copyright)
        res.AppendLine("AssemblyName: " + template + My.Application.Info.AssemblyName)

        res.AppendLine("")
        ' With the default empty MoreText, the condition is still true. It appends a lone line
        ' break, which shows as extra blank lines.
        If MoreText IsNot Nothing Then res.AppendLine(MoreText + ControlChars.NewLine)

        res.AppendLine("ApplicationName: " + template + TB.SystemMain.modSystem.ApplicationTitle())
        res.AppendLine("File version: " + template + TB.SystemMain.modSystem.ApplicationVersion())
        res.AppendLine("AppPath: " + template + TB.SystemMain.modSystem.AppPath())
        res.AppendLine("DocumentPath: " + template + TB.SystemMain.modSystem.DocumentPath())

        res.AppendLine("")
        res.AppendLine("OSFullName: " + template + My.Computer.Info.OSFullName)
        res.AppendLine("OSVersion: " + template + My.Computer.Info.OSVersion)
        ' WorkingArea excludes taskbars, so this can be smaller than the true resolution. It reads
        ' like "1920 x 1040 (x32)", with the colour depth in the brackets.
        res.AppendLine("Screen res.: " + template + My.Computer.Screen.WorkingArea.Width.ToString + " x " + My.Computer.Screen.WorkingArea.Height.ToString + " (x" + CStr(My.Computer.Screen.BitsPerPixel) + ")")
        res.AppendLine("Local time: " + template + My.Computer.Clock.LocalTime.ToString)
        res.AppendLine("Gmt time: " + template + My.Computer.Clock.GmtTime.ToString)
        res.AppendLine("Network: " + template + CStr(My.Computer.Network.IsAvailable))
        res.AppendLine("Culture name: " + template + CultureInfo.CurrentCulture.ToString)

        Return res.ToString
    End Function

    Private Sub txtWebsite_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles txtWebsite.MouseRightButtonDown
        Dim u As String = Me.Website
        If Not u.Contains(":") Then u = "http://" + u
        System.Diagnostics.Process.Start(u)
    End Sub

    Private Sub btnClipboard_Click(sender As Object, e As RoutedEventArgs) Handles btnClipboard.Click
        ' Clipboard errors are swallowed. In that case the confirmation box is not shown and the
        ' user gets no feedback.
        Try
            Clipboard.Clear()
            Clipboard.SetText(txtData.Text)
            MessageBox.Show("Info is now in your clipboard")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnScreenshot_Click(sender As Object, e As RoutedEventArgs) Handles btnScreenshot.Click
        'Capture and save
        Dim b As System.Drawing.Bitmap = CaptureScreen()
        ' The relative name resolves against the current working directory. The tick count keeps
        ' repeated captures from overwriting each other.
        Dim f As New FileInfo("Screenshot " + TBHApplication.Title + " - " + CStr(DateTime.Now.Ticks) + ".jpg")
        b.Save(f.FullName, System.Drawing.Imaging.ImageFormat.Jpeg)
        ' The bitmap is released once saved. Explorer then opens the folder with the new file
        ' selected.
        b.Dispose()

        'Process
        Process.Start("explorer.exe", "/select,""" + f.FullName + """")
    End Sub

    ''' <summary>
    ''' The event goes out first so listeners can act before the page leaves. Navigation back
    ''' happens only when a NavigationService exists.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        'Event
        RaiseEvent OkPressed()

        'Default handler
        If TBHApplication.NavigationService IsNot Nothing Then TBHApplication.NavigationService.GoBack()
    End Sub

    ''' <summary>
    ''' Everything here is rebuilt on every Loaded. This includes the report, the logo and the
    ''' attribute boxes.
    ''' </summary>
    Private Sub PageGlobalAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        'Data
        txtData.Text = CreateInfos()

        'Retrieve properties
        Dim _Assembly As Assembly = Reflection.Assembly.GetExecutingAssembly()

        'Logo1
        Dim _Bitmap As System.Drawing.Bitmap = TB.Imaging.modImaging.ImageFromAssociatedFile(New FileInfo(System.Windows.Forms.Application.ExecutablePath))
        ' Drawing the icon onto a white-cleared 24-bit canvas drops its alpha channel. Transparent
        ' areas show as white in the logo.
        Dim _OptimizedImage As New System.Drawing.Bitmap(_Bitmap.Width, _Bitmap.Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(_OptimizedImage)
            g.Clear(System.Drawing.Color.White)
            g.DrawImage(_Bitmap, 0, 0)
        End Using
        ' Both GDI bitmaps are disposed only after the conversion call has returned.
        Me.ApplicationLogo = BitmapToWpfBitmapSource(_OptimizedImage, Me)
        _OptimizedImage.Dispose()
        _Bitmap.Dispose()

        Dim _Attributes As System.Attribute() = System.Attribute.GetCustomAttributes(_Assembly)

        'Enumerate
        For Each _Attribute As System.Attribute In _Attributes
            If TypeOf _Attribute Is AssemblyProductAttribute Then
                Me.txtTrademark.Text = (CType(_Attribute, AssemblyProductAttribute)).Product
            ElseIf TypeOf _Attribute Is AssemblyCompanyAttribute Then
                Me.txtCompanyName.Text = (CType(_Attribute, AssemblyCompanyAttribute)).Company
            ElseIf TypeOf _Attribute Is AssemblyTitleAttribute Then
                Me.txtApplicationTitle.Text = (CType(_Attribute, AssemblyTitleAttribute)).Title
            ElseIf TypeOf _Attribute Is AssemblyDescriptionAttribute Then
                Me.txtApplicationDescription.Text = (CType(_Attribute, AssemblyDescriptionAttribute)).Description
            ElseIf TypeOf _Attribute Is AssemblyFileVersionAttribute Then
                Me.txtVersion.Text = "V" + (CType(_Attribute, AssemblyFileVersionAttribute)).Version
            End If
        Next
    End Sub

    Private Sub txtEmail_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles txtEmail.MouseRightButtonDown
        Dim u As String = Me.Email
        ' An address without a colon becomes a mailto link with the escaped title as subject and
        ' the full report as body. A value that already has a colon is opened as given, with no
        ' subject or body added.
        If Not u.Contains(":") Then u = "mailto:" + u + "?subject=" + Uri.EscapeDataString(TBHApplication.Title) + "&body=" + Uri.EscapeDataString(txtData.Text)
        System.Diagnostics.Process.Start(u)
    End Sub
#End Region

End Class
