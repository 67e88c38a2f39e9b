' A state block whose picture follows its State value, exposing FillImage, Key, Title and State as
' dependency properties that its own XAML binds to through DataContext = Me. Setting State runs
' the change callback. That callback picks an image under images/State and replaces FillImage with
' a fresh brush loaded from the application's pack resources.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ucOkBlock
    Inherits UserControl

    Public Shared ReadOnly FillImageProperty As DependencyProperty = _
        DependencyProperty.Register("FillImage", _
        GetType(Media.Brush), _
        GetType(ucOkBlock), _
        New FrameworkPropertyMetadata(Nothing))

    Public Shared ReadOnly KeyProperty As DependencyProperty = _
             DependencyProperty.Register("Key", _
             GetType(String), _
             GetType(ucOkBlock), _
             New FrameworkPropertyMetadata(""))

    Public Shared ReadOnly TitleProperty As DependencyProperty = _
            DependencyProperty.Register("Title", _
            GetType(String), _
            GetType(ucOkBlock), _
            New FrameworkPropertyMetadata(""))

    ''' <summary>
    ''' The callback fires only when State actually changes, so the initial None keeps the inactive
    ''' image set in the constructor.
    ''' </summary>
    Public Shared ReadOnly StateProperty As DependencyProperty = _
         DependencyProperty.Register("State", _
         GetType(SELREREX.Enumerations.ProcessEnum), _
         GetType(ucOkBlock), _
         New FrameworkPropertyMetadata(SELREREX.Enumerations.ProcessEnum.None, AddressOf OnStateChanged))

    Public Sub New()
        InitializeComponent()
        Me.DataContext = Me
        FillImage = LoadImage("images/State/Ok_inactive.png")
        ' The key text is hidden by default; ucProgress.SetState shows it only while the block is
        ' Processing.
        txtKey.Visibility = Visibility.Collapsed

    End Sub
    Public Property FillImage() As System.Windows.Media.Brush
        Get
            Return GetValue(FillImageProperty)
        End Get
        Set(ByVal value As System.Windows.Media.Brush)
            SetValue(FillImageProperty, value)
        End Set
    End Property
    Public Property Key() As String
        Get
            Return GetValue(KeyProperty)
        End Get
        Set(ByVal value As String)
            SetValue(KeyProperty, value)
        End Set
    End Property
    Public Property Title() As String
        Get
            Return GetValue(TitleProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    Public Property State() As SELREREX.Enumerations.ProcessEnum
        Get
            Return GetValue(StateProperty)
        End Get
        Set(ByVal value As SELREREX.Enumerations.ProcessEnum)
            SetValue(StateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the overridable instance method so derived controls can react to state changes.
    ''' </summary>
    Private Shared Sub OnStateChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim o As ucOkBlock = d
        Dim oldvalue As SELREREX.Enumerations.ProcessEnum = e.OldValue
        Dim newvalue As SELREREX.Enumerations.ProcessEnum = o.State
        o.OnStateChanged(oldvalue, newvalue)
    End Sub

    Protected Overridable Sub OnStateChanged(ByVal oldState As SELREREX.Enumerations.ProcessEnum, ByVal newState As SELREREX.Enumerations.ProcessEnum)
        Dim f As String = "Ok_inactive.png"
        ' Every state lands in a branch, so the Ok_inactive default is never used here: None and
        ' Processing both show Warning2.png. For example, resetting to None after Ok shows the
        ' warning image, not the inactive one.
        Select Case newState
            Case SELREREX.Enumerations.ProcessEnum.Failed
                f = "False.png"
            Case SELREREX.Enumerations.ProcessEnum.Successfully
                f = "Ok.png"
            Case SELREREX.Enumerations.ProcessEnum.Aborted
                f = "Aborted.png"
            Case Else
                f = "Warning2.png"
        End Select
        FillImage = LoadImage("images/State/" + f)
    End Sub

    Function LoadImage(ByVal ContentRelativeFileName As String) As System.Windows.Media.ImageBrush

        Dim entryAssemblyName As String = Reflection.Assembly.GetCallingAssembly.GetName().Name
        Dim uriSource As New Uri(ContentRelativeFileName, UriKind.RelativeOrAbsolute)

        uriSource = New Uri("pack://application:,,,/" & ContentRelativeFileName)
        Return LoadImage(uriSource)
    End Function
    Private Function LoadImage(ByVal U As Uri) As System.Windows.Media.ImageBrush
        ' Each call creates a new BitmapImage and brush; Uniform keeps the image's aspect ratio
        ' inside the block.
        Dim i As New System.Windows.Media.Imaging.BitmapImage(U)
        Dim ib As New System.Windows.Media.ImageBrush
        ib.ImageSource = i
        ib.Stretch = Media.Stretch.Uniform
        Return ib
    End Function
End Class
