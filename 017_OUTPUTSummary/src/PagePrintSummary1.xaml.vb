' Drives a WebBrowser through a timed sequence that shows a spinner page, takes a snapshot of the
' shared summary graph as a PNG, generates the summary HTML, and reports the rendered page size.
' Start resets _Index and restarts a 200 ms DispatcherTimer, and each tick calls Progress, which
' acts on the current step and then advances it. Step 0 resizes the graph taken from
' clsOutputSummary._GraphGrid and saves its layout in the Old* fields. Step 9 renders the image,
' restores that layout and loads the generated page. Step 10 raises PagePrinted, after which
' PrintNow or SaveNow can act on the loaded document; the two converters map values to Visibility
' or Boolean.
Imports mshtml
Imports System

Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Printing

Imports System.Data.OleDb

Imports System.Windows.Threading
Imports System.Globalization

Imports OUTPUT___Summary.TB.String
Imports OUTPUT___Summary.TB.SystemMain
Imports OUTPUT___Summary.TB.FileSystem
Imports OUTPUT___Summary.TB.Imaging

Imports System.IO.IsolatedStorage

Imports System.Windows.Media.Imaging
Imports System.Threading.Thread

Imports System.Drawing.Imaging
Imports System.Web



Public Class PagePrintSummary1



    ''' <summary>
    ''' Raised by step 10 with the body's offsetWidth and offsetHeight once the document reports
    ''' complete.
    ''' </summary>
    Public Event PagePrinted(ByVal PixelWidth As Integer, ByVal PixelHeight As Integer) 'PixelWidth, PixelHeight

    Public Event DocumentReady()

#Region "Print"
    ''' <summary>
    ''' Changes the Windows default printer, which is the one the browser's print command uses.
    ''' </summary>
    Private Declare Auto Function SetDefaultPrinter Lib "winspool.drv" (ByVal Name As String) As Boolean

    ''' <summary>
    ''' Only a stored PromptForPrinter of "0" suppresses the print dialog; the value starts as "1".
    ''' Any exception, including a missing document, is swallowed.
    ''' </summary>
    Public Sub PrintNow()

        Try



            Dim _prompt As String = "1"
            AppSettings.TryToRestoreSetting("PromptForPrinter", _prompt)

            Dim _setPrompt As Boolean = True

            If _prompt = "0" Then
                _setPrompt = False
            End If


            ' The printer chosen on the configuration page becomes the default printer, which the
            ' browser prints to (and preselects in its dialog).
            Dim _printer As String = ""
            AppSettings.TryToRestoreSetting("DefaultPrinter", _printer)
            If Not String.IsNullOrEmpty(_printer) Then SetDefaultPrinter(_printer)

            ' The second argument of execCommand is the show-UI flag, so it decides whether the
            ' printer dialog appears.
            CType(WebBrowser1.Document, IHTMLDocument2).execCommand("print", _setPrompt)

        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Saves the page body as a Unicode HTML file under SysFolder\Print and opens it with the
    ''' shell's default handler; any failure is swallowed.
    ''' </summary>
    Public Sub SaveNow(ByVal FileTitle As String)

        Try

            Dim _prompt As String = "1"
            AppSettings.TryToRestoreSetting("PromptForPrinter", _prompt)

            Dim _setPrompt As Boolean = True

            If _prompt = "0" Then
                _setPrompt = False
            End If

            FileTitle = modString.TrimToChars(FileTitle, modString.TrimToCharsEnum.FileNameSimple)
            ' The title is reduced to file-name characters and suffixed with the tick count, e.g.
            ' "Summary" becomes "Summary_<ticks>.html", so repeated saves do not overwrite each
            ' other.
            FileTitle = FileTitle & "_" & DateTime.Now.Ticks.ToString

            ' Only the body's outerHTML is written, so anything in the document head is not part
            ' of the saved file.
            Dim _x As String = CType(WebBrowser1.Document, IHTMLDocument2).body.outerHTML

            Dim _fi As New FileInfo(System.IO.Path.Combine(MAINInterface.clsHelper.SysFolder(), "Print\" & FileTitle & ".html"))

            CreateDirectories(_fi.Directory)

            My.Computer.FileSystem.WriteAllText(_fi.FullName, _x, False, System.Text.Encoding.Unicode)

            Try
                Dim _a As String = ""
                System.Diagnostics.Process.Start(_fi.FullName, _a)
            Catch ex As Exception
            End Try


        Catch ex As Exception

        End Try

    End Sub

#End Region

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()


        ' At 200 ms per step, a full run of steps 0 to 10 takes at least eleven ticks, about 2.2
        ' seconds, longer if step 10 has to wait.
        TmrP = New Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(200)}

        ' Add any initialization after the InitializeComponent() call.

    End Sub


    ''' <summary>
    ''' Resetting _Index and restarting the timer begins again from step 0, even if a run is already
    ''' in progress.
    ''' </summary>
    Public Sub Start()
        _Index = 0
        TmrP.Stop()
        TmrP.Start()
    End Sub


    Private Sub WebBrowser1_Loaded(sender As Object, e As RoutedEventArgs) Handles WebBrowser1.Loaded
        RaiseEvent DocumentReady()
    End Sub

    Private Sub Progress()
        ' Each step adds 10 percent; step 10 gives 100, which hides the bar, while steps 0 to 9
        ' keep it visible.
        pgrUpdate.Value = _Index * 10
        If pgrUpdate.Value > 99 Then
            pgrUpdate.Visibility = Visibility.Collapsed
        Else
            pgrUpdate.Visibility = Visibility.Visible

        End If


        Select Case _Index
            Case 0


                Dim _sSpinner As String = My.Resources.Spinner

                ' The spinner GIF is extracted from resources only when it is not already in Temp,
                ' then reused.
                Dim _fi As New FileInfo(DocumentPath() & "Temp\Spinner.gif")

                If Not _fi.Exists Then
                    CreateDirectories(_fi.Directory)
                    My.Resources.Rotating_Spinner_44.Save(_fi.FullName, System.Drawing.Imaging.ImageFormat.Gif)
                End If

                ' The spinner HTML resource contains a <%spinner%> placeholder that is replaced
                ' with the file URL of the extracted GIF.
                _sSpinner = _sSpinner.Replace("<%spinner%>", "file:///" & _fi.FullName)
                WebBrowser1.NavigateToString(_sSpinner)
                '####################################################
                'before saving the graph we need to
                '1. change the height/width of the graph to our needs
                '2. turn off the BLACK STRETCHING BACKGROUND !
                If clsOutputSummary._GraphGrid Is Nothing Then Exit Select

                Dim _Previous As UserControl = UserControlGraph
                UserControlGraph = CType(clsOutputSummary._GraphGrid, UserControl)

                If UserControlGraph Is Nothing Then Exit Select

                ' Saved here and restored in SaveSolratixImage after the snapshot.
                If UserControlGraph IsNot _Previous Then
                    OldTag = UserControlGraph.Tag
                    OldHeight = UserControlGraph.Height
                    OldWidth = UserControlGraph.Width
                    OldHStretch = UserControlGraph.HorizontalAlignment
                    OldVStretch = UserControlGraph.VerticalAlignment
                End If

                ' The graph's parent is cast to Grid; its current ActualWidth becomes the graph
                ' width, and the height is fixed at 380 for the snapshot.
                Dim _Grid As Grid = CType(UserControlGraph.Parent, Grid)

                UserControlGraph.Width = _Grid.ActualWidth
                UserControlGraph.Height = 380

                UserControlGraph.HorizontalAlignment = HorizontalAlignment.Left
                UserControlGraph.VerticalAlignment = VerticalAlignment.Top

                ' The named black background element inside the graph is hidden for the snapshot
                ' and made visible again in SaveSolratixImage.
                Dim _el As FrameworkElement = CType(UserControlGraph.FindName("BlackBackgroundGrid"), FrameworkElement)
                _el.Visibility = Visibility.Collapsed

            Case 9

                ' Runs before GetHtml so the image file and clsOutputSummary.fiSolratixGraph are
                ' already updated when the HTML is generated.
                SaveSolratixImage()

                ' HugeList is passed to the HTML generator unchanged.
                Dim _strNewHtml As String = HtmlReader.GetHtml(HugeList)

                WebBrowser1.Refresh(True)
                Dim _fiTemp As New FileInfo(System.IO.Path.Combine(DocumentPath(), "Temp\print.html"))
                CreateDirectories(_fiTemp.Directory)
                ' The page is written as UTF-8 to Temp\print.html and loaded from disk, so it can
                ' reference the graph PNG in the same folder by file path.
                My.Computer.FileSystem.WriteAllText(_fiTemp.FullName, _strNewHtml, False, System.Text.Encoding.UTF8)

                WebBrowser1.Navigate(New Uri(_fiTemp.FullName, UriKind.Absolute))

            Case 10
                Dim _Doc As IHTMLDocument2 = CType(WebBrowser1.Document, IHTMLDocument2)
                Dim strStatus As String = _Doc.readyState

                Dim _PxWidth As Integer = 0
                Dim _PxHeight As Integer = 0

                If strStatus.ToLower.Trim = "complete" Then
                    Dim x = _Doc.body.offsetHeight
                    Dim y = _Doc.body.offsetWidth

                    _PxWidth = y
                    _PxHeight = x

                    RaiseEvent PagePrinted(_PxWidth, _PxHeight)

                Else
                    ' Stepping back one makes the increment below leave _Index at 10, so this case
                    ' is retried on every tick until the document is complete.
                    _Index -= 1
                End If

            Case Else


        End Select

        _Index += 1
        ' The timer stops only after step 10 has raised PagePrinted, when _Index reaches 11.
        If _Index > 10 Then TmrP.Stop()


    End Sub

    ''' <summary>
    ''' Renders _GraphGrid at its actual size at 96 DPI, or uses a blank 800 by 1000 bitmap if
    ''' rendering throws, saves it as dirpgraph.png, darkens its grey pixels, then restores the
    ''' graph layout saved in step 0.
    ''' </summary>
    Private Sub SaveSolratixImage()

        'dirpgraph.png

        Dim _rtb As RenderTargetBitmap

        Try
            _rtb = New RenderTargetBitmap(CInt(clsOutputSummary._GraphGrid.ActualWidth), CInt(clsOutputSummary._GraphGrid.ActualHeight), 96D, 96D, PixelFormats.Pbgra32)
            _rtb.Render(clsOutputSummary._GraphGrid)
        Catch ex As Exception
            _rtb = New RenderTargetBitmap(800, 1000, 96D, 96D, PixelFormats.Pbgra32)
        End Try

        'http://www.wpftutorial.net/renderingcontrols.html
        Dim _pngEncoder As New PngBitmapEncoder()
        _pngEncoder.Frames.Add(BitmapFrame.Create(_rtb))

        Dim _fi As New FileInfo(DocumentPath() & "\Temp\dirpgraph.png")
        CreateDirectories(_fi.Directory)

        ' Set before the file is written so HTML generated after this call refers to this image.
        clsOutputSummary.fiSolratixGraph = _fi

        Dim _str As FileStream = File.Create(_fi.FullName)
        _pngEncoder.Save(_str)
        _str.Close()

        Dim _Bitmap As System.Drawing.Bitmap = LoadBitmapWithoutLock(_fi.FullName, True)

        For iY As Integer = 0 To _Bitmap.Height - 1
            For iX As Integer = 0 To _Bitmap.Width - 1
                Dim _Pixel As System.Drawing.Color = _Bitmap.GetPixel(iX, iY)
                ' Only pure greys with R = G = B below 250 are changed, each darkened by 30 and
                ' clamped at 0: 100 becomes 70, 20 becomes 0, and near-white 250 to 255 is left as
                ' is.
                If _Pixel.R = _Pixel.B And _Pixel.R = _Pixel.G Then
                    If _Pixel.R < 250 Then
                        Dim _rgb As Integer = Math.Max(0, _Pixel.R - 30)
                        _Bitmap.SetPixel(iX, iY, System.Drawing.Color.FromArgb(_Pixel.A, _rgb, _rgb, _rgb))
                    End If
                End If
            Next
        Next

        _Bitmap.Save(_fi.FullName, ImageFormat.Png)
        _Bitmap.Dispose()


        If UserControlGraph IsNot Nothing Then
            UserControlGraph.Tag = OldTag
            UserControlGraph.Width = OldWidth
            UserControlGraph.Height = OldHeight
            UserControlGraph.HorizontalAlignment = OldHStretch
            UserControlGraph.VerticalAlignment = OldVStretch
            Dim _el As FrameworkElement = CType(UserControlGraph.FindName("BlackBackgroundGrid"), FrameworkElement)
            _el.Visibility = Visibility.Visible
            ' Clearing the reference makes the next step 0 see a different control and save a
            ' fresh copy of its layout.
            UserControlGraph = Nothing

        End If


    End Sub

    Private WithEvents TmrP As DispatcherTimer
    ''' <summary>
    ''' Current step of the Progress sequence, from 0 to 10; it reaches 11 when the run finishes.
    ''' </summary>
    Dim _Index As Integer

    Public HugeList As Boolean


    Private Sub TmrP_Tick(sender As Object, e As EventArgs) Handles TmrP.Tick
        Progress()
    End Sub

    ''' <summary>
    ''' Layout of the graph before step 0 changed it, written back by SaveSolratixImage.
    ''' </summary>
    Dim OldWidth As Double
    Dim OldHeight As Double
    Dim OldTag As Object
    Dim OldHStretch As HorizontalAlignment
    Dim OldVStretch As VerticalAlignment
    Dim OldScroll As Double
    Dim UserControlGraph As UserControl

End Class

#Region "Visibilitty Converters"

Public Class BoolToVisConverter
    Implements IValueConverter


    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Return BoolVisibilityConverter(value, targetType, parameter, culture)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return BoolVisibilityConverter(value, targetType, parameter, culture)
    End Function

    ''' <summary>
    ''' Reduces the value to a Boolean and then maps it to the target type: Visibility becomes True
    ''' only when Visible, enums become their underlying integer, a null Boolean? becomes False, a
    ''' non-empty string becomes True, and a nonzero number becomes True. A parameter of "1" inverts
    ''' the result. For example "abc" with a Visibility target gives Visible, while 0 with parameter
    ''' "1" also gives Visible.
    ''' </summary>
    Public Shared Function BoolVisibilityConverter(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object
        If value IsNot Nothing Then
            If TypeOf value Is Visibility Then
                ' The enum is compared through its numeric value, where Visible is 0.
                If CByte(value) = Visibility.Visible Then
                    value = True
                Else
                    value = False
                End If
            End If

            If value.GetType().IsEnum Then
                Dim _type As Type

                _type = value.GetType().GetEnumUnderlyingType()

                If _type Is GetType(Byte) Then
                    value = CByte(value)
                End If
                If _type Is GetType(Short) Then
                    value = CShort(value)
                End If
                If _type Is GetType(Integer) Then
                    value = CInt(value)
                End If
                If _type Is GetType(Long) Then
                    value = CLng(value)
                End If

            End If
        End If

        If TypeOf value Is Boolean? Then
            If value Is Nothing Then
                value = False
            Else
                value = CType(value, Boolean)
            End If
        End If

        If TypeOf value Is String Then
            If CStr(value).Length > 0 Then
                value = True
            Else
                value = False
            End If
        End If

        ' Booleans are excluded because VB's IsNumeric also accepts them, so a Boolean would
        ' otherwise be turned into a string and reparsed.
        If Not TypeOf value Is Boolean AndAlso IsNumeric(value) Then
            Dim _number As Double
            Dim _str As String = CStr(value)
            Double.TryParse(_str, _number)
            If _number = 0 Then
                value = False
            Else
                value = True
            End If

        End If

        ' Values that are not Boolean at this point, such as other objects, are not inverted.
        If parameter = "1" Then
            If TypeOf value Is Boolean Then
                value = Not CType(value, Boolean)
            End If
            If TypeOf value Is Visibility Then
                If CByte(value) = Visibility.Visible Then
                    value = Visibility.Collapsed
                Else
                    value = Visibility.Visible
                End If
            End If
        End If

        ' A nullable Boolean target is handled like Boolean.
        If targetType Is GetType(Boolean?) Then
            targetType = GetType(Boolean)
        End If

        If targetType Is GetType(DataGridRowDetailsVisibilityMode) Then
            If CBool(value) Then
                Return DataGridRowDetailsVisibilityMode.VisibleWhenSelected
            Else
                Return DataGridRowDetailsVisibilityMode.Collapsed
            End If
        ElseIf targetType Is GetType(Visibility) Then
            If CBool(value) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        ElseIf targetType Is GetType(Boolean) Then
            ' A non-Boolean value, such as an object of another type, counts as True whenever it
            ' is not Nothing.
            If TypeOf value Is Boolean Then
                If CBool(value) Then
                    Return True
                Else
                    Return False
                End If
            Else
                If value Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            End If
        Else
            ' Any other target type receives Collapsed whatever the value.
            Return Visibility.Collapsed
        End If
    End Function

End Class

''' <summary>
''' Always passes "1" to the shared converter, so it ignores its own parameter and gives the inverse
''' of BoolToVisConverter in both directions.
''' </summary>
Public Class BoolNotVisConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Return (BoolToVisConverter.BoolVisibilityConverter(value, targetType, "1", culture))
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return (BoolToVisConverter.BoolVisibilityConverter(value, targetType, "1", culture))
    End Function

End Class

#End Region
