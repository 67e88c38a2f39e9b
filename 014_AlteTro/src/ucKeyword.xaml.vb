' Hosts one keyword step as a WPF user control: it keeps an Active flag, a KeyStart/KeyEnd marker
' pair, a Progress value that shows or hides a progress grid, and title, example and description
' texts that XAML can bind to. Parse forwards queue items to listeners through the Parsed event,
' and derived controls override Parse, Clear and DataReceivedFromDevice to add their own
' processing. The Active flag is saved to and loaded from an XML settings file under the control's
' Title. The cancel button calls the overridable Clear, so a derived control's cancel logic runs.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows

Public Class ucKeyword
    Implements iKeyword, INotifyPropertyChanged

    ''' <summary>
    ''' Shared, so a single cancel flag serves every ucKeyword and every derived instance: a Clear
    ''' on one cancels work in all of them, and any Parse call through this base resets it.
    ''' </summary>
    Public Shared _Cancelled As Boolean
    Public Event Parsed As iKeyword.ParsedEventHandler Implements iKeyword.Parsed
    ''' <summary>
    ''' Starts at 100, the idle value, so the progress grid begins hidden.
    ''' </summary>
    Private _Progress As Double = 100
    Private _Active As Boolean = False
    Private _KeyStart As String = ""
    Private _KeyEnd As String = ""

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' PropertyChanged is raised only by the setters below, and only after the value has actually
    ''' changed.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal Title As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Title))
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Setting Progress back to 100 hides the progress grid. Derived controls override this to also
    ''' stop their own work.
    ''' </summary>
    Public Overridable Sub Clear() Implements iKeyword.Clear
        Progress = 100
    End Sub

    Public Property Progress As Double Implements iKeyword.Progress
        Get
            Return _Progress
        End Get
        Set(value As Double)
            If value = _Progress Then Exit Property
            _Progress = value
            ' The setter can run on a background worker thread, so the grid is changed through the
            ' dispatcher. Below 100 the grid is shown; otherwise it is hidden.
            If _Progress < 100 Then
                Me.Dispatcher.BeginInvoke(Sub()
                                              ProgressGrid.Visibility = Windows.Visibility.Visible
                                          End Sub)
            Else
                Me.Dispatcher.BeginInvoke(Sub()
                                              ProgressGrid.Visibility = Windows.Visibility.Collapsed
                                          End Sub)
            End If
            RaisePropertyChanged("Progress")
        End Set
    End Property
    Public Property Active As Boolean Implements iKeyword.Active
        Get
            Return _Active
        End Get
        Set(value As Boolean)
            If _Active = value Then Exit Property
            _Active = value
            RaisePropertyChanged("Active")
        End Set
    End Property
    ''' <summary>
    ''' Title, Example and Description are dependency properties with "" as the default, so they can
    ''' be set and bound from XAML. Example is not part of iKeyword.
    ''' </summary>
    Public Shared ReadOnly TitleProperty As DependencyProperty =
        DependencyProperty.Register("Title", GetType(String), GetType(ucKeyword), New FrameworkPropertyMetadata(""))

    Public Shared ReadOnly ExampleProperty As DependencyProperty =
        DependencyProperty.Register("Example", GetType(String), GetType(ucKeyword), New FrameworkPropertyMetadata(""))


    Public Property Title As String Implements iKeyword.Title
        Get
            Return GetValue(TitleProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    Public Property Example As String
        Get
            Return GetValue(ExampleProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ExampleProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' KeyStart and KeyEnd hold the opening and closing marker texts that derived parsers search
    ''' for.
    ''' </summary>
    Public Property KeyStart As String Implements iKeyword.KeyStart
        Get
            Return _KeyStart
        End Get
        Set(value As String)
            If _KeyStart = value Then Exit Property
            _KeyStart = value
            RaisePropertyChanged("KeyStart")
        End Set
    End Property
    Public Property KeyEnd As String Implements iKeyword.KeyEnd
        Get
            Return _KeyEnd
        End Get
        Set(value As String)
            If _KeyEnd = value Then Exit Property
            _KeyEnd = value
            RaisePropertyChanged("KeyEnd")
        End Set
    End Property

    Public Shared ReadOnly DescriptionProperty As DependencyProperty =
    DependencyProperty.Register("Description", GetType(String), GetType(ucKeyword), New FrameworkPropertyMetadata(""))

    Public Property Description As String Implements iKeyword.Description
        Get
            Return GetValue(DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetValue(DescriptionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Resets the shared cancel flag and passes the items on through Parsed unchanged.
    ''' AnyItemsFound is not read or written here.
    ''' </summary>
    Public Overridable Sub Parse(ByRef datas As clsQueueItems, IKeyPluginIndex As Integer, ByRef AnyItemsFound As Boolean) Implements iKeyword.Parse
        _Cancelled = False
        RaiseEvent Parsed(Me, datas, IKeyPluginIndex)
    End Sub
    ''' <summary>
    ''' Looks up the "Active" value stored under the "ucKeyword" section and this control's Title,
    ''' so Title must be set before this is called, and controls with the same Title share one
    ''' entry.
    ''' </summary>
    Public Sub LoadSetting(fi As FileInfo) Implements iKeyword.LoadSetting
        Dim xmlBuilder As New clsXmlBuilder
        Dim ActiveBool As String = ""
        If xmlBuilder.ReadSingleValue(fi.FullName, "ucKeyword", Me.Title, "Active", ActiveBool, "") Then
            If Not String.IsNullOrEmpty(ActiveBool) Then
                ' Only "1" and "0" are recognised. A missing, empty or other value leaves Active
                ' unchanged.
                If ActiveBool = "1" Then
                    Me.Active = True
                ElseIf ActiveBool = "0" Then
                    Me.Active = False
                End If
            End If
        End If
    End Sub

    Public Sub SaveSetting(fi As FileInfo) Implements iKeyword.SaveSetting
        Dim xmlBuilder As New clsXmlBuilder
        Dim ActiveBool As String = ""
        ' Writes the format that LoadSetting reads, so a save followed by a load restores the same
        ' Active value.
        xmlBuilder.Modify(fi.FullName, "ucKeyword", Me.Title, "Active", If(Me.Active, "1", "0"))
    End Sub
    ''' <summary>
    ''' Does nothing in the base control. Derived controls override it to handle incoming device
    ''' data.
    ''' </summary>
    Public Overridable Sub DataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems) Implements iKeyword.DataReceivedFromDevice

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Clear()
    End Sub

End Class
