' WPF user control for one device keyword, implementing both IKeyword and change notification.
' Progress, Active, KeyStart and KeyEnd are plain fields that raise PropertyChanged only when
' their value really changes; Title, Example and Description are dependency properties with an
' empty-string default. Setting Progress shows the progress grid while the value is below 100 and
' hides it at 100 or more, with the change posted through the dispatcher. Parse resets the cancel
' flag and raises Parsed for listeners, and the Active flag is saved to and read from an XML file,
' keyed by the control's type name and its Title.
Imports AlteTro

Partial Public Class ucLorsatroKeyword
    Implements AlteTro.IKeyword
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Reset to False at the start of every Parse; it is Protected Friend so derived keywords can
    ''' set it.
    ''' </summary>
    Protected Friend _Cancelled As Boolean
    Public Event Parsed As AlteTro.IKeyword.ParsedEventHandler Implements AlteTro.IKeyword.Parsed

    Public Overridable Sub Clear() Implements AlteTro.IKeyword.Clear
        ' Setting 100 hides the progress grid through the Progress setter.
        Me.Progress = 100
    End Sub

    Protected Sub RaisePropertyChanged(Title As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Title))
    End Sub

    Private _Progress As Double = 100

    Public Property Progress As Double Implements AlteTro.IKeyword.Progress
        Get
            Return _Progress
        End Get
        Set(value As Double)
            ' The equality check skips dispatcher posts and notifications when the same value is
            ' set again.
            If value <> _Progress Then
                _Progress = value

                If _Progress < 100 Then
                    ' BeginInvoke queues the visibility change on the control's dispatcher thread
                    ' and returns without waiting, so the grid is updated after the setter
                    ' returns.
                    Me.Dispatcher.BeginInvoke(Sub()
                                                  Me.ProgressGrid.Visibility = Windows.Visibility.Visible
                                              End Sub)
                Else
                    Me.Dispatcher.BeginInvoke(Sub()
                                                  Me.ProgressGrid.Visibility = Windows.Visibility.Collapsed
                                              End Sub)
                End If

                RaisePropertyChanged("Progress")
            End If
        End Set
    End Property

    Private _Active As Boolean = False
    ''' <summary>
    ''' Keywords with many options like LEVEL a.s.f can be activated and only
    ''' the activated will be visible within the condensed keyword line of the options 
    ''' 
    ''' LEVEL15.6dBm SQUELCH ON
    ''' </summary>
    Public Property Active As Boolean Implements AlteTro.IKeyword.Active
        Get
            Return _Active
        End Get
        Set(value As Boolean)
            If _Active <> value Then
                _Active = value
                RaisePropertyChanged("Active")
            End If
        End Set
    End Property

    Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register("Title", GetType(String), GetType(ucLorsatroKeyword), New FrameworkPropertyMetadata(""))
    ''' <summary>
    ''' Title is also the key under which Active is stored, so renaming a keyword makes it read and
    ''' write a different settings entry.
    ''' </summary>
    Public Shadows Property Title As String Implements AlteTro.IKeyword.Title
        Get
            Return GetValue(TitleProperty)
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ExampleProperty As DependencyProperty = DependencyProperty.Register("Example", GetType(String), GetType(ucLorsatroKeyword), New FrameworkPropertyMetadata(""))
    Public Property Example As String
        Get
            Return GetValue(ExampleProperty)
        End Get
        Set(value As String)
            SetValue(ExampleProperty, value)
        End Set
    End Property

    Private _KeyStart As String = ""
    Public Property KeyStart As String Implements AlteTro.IKeyword.KeyStart
        Get
            Return _KeyStart
        End Get
        Set(value As String)
            If _KeyStart <> value Then
                _KeyStart = value
                RaisePropertyChanged("KeyStart")
            End If
        End Set
    End Property

    Private _KeyEnd As String = ""
    Public Property KeyEnd As String Implements AlteTro.IKeyword.KeyEnd
        Get
            Return _KeyEnd
        End Get
        Set(value As String)
            If _KeyEnd <> value Then
                _KeyEnd = value
                RaisePropertyChanged("KeyEnd")
            End If
        End Set
    End Property

    Public Shared ReadOnly DescriptionProperty As DependencyProperty = DependencyProperty.Register("Description", GetType(String), GetType(ucLorsatroKeyword), New FrameworkPropertyMetadata(""))
    Public Property Description As String Implements AlteTro.IKeyword.Description
        Get
            Return GetValue(DescriptionProperty)
        End Get
        Set(value As String)
            SetValue(DescriptionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The base version leaves datas and AnyItemsFound untouched; handlers of Parsed get the same
    ''' queue reference and plugin index.
    ''' </summary>
    Public Overridable Sub Parse(ByRef datas As AlteTro.clsQueueItems, ByVal IKeyPluginIndex As Integer, ByRef AnyItemsFound As Boolean) Implements AlteTro.IKeyword.Parse
        Me._Cancelled = False

        RaiseEvent Parsed(Me, datas, IKeyPluginIndex)
    End Sub

    Public Sub LoadSetting(fi As IO.FileInfo) Implements AlteTro.IKeyword.LoadSetting

        Dim x As New MAINInterface.clsXmlBuilder
        Dim strCheck As String = ""
        ' Active changes only when a value was read and it is exactly "1" or "0"; any other stored
        ' text keeps the current state.
        If x.ReadSingleValue(fi.FullName, Me.GetType.Name, Title, "Active", strCheck) Then
            If Not String.IsNullOrEmpty(strCheck) Then
                If strCheck = "1" Then
                    Active = True
                ElseIf strCheck = "0" Then
                    Active = False
                End If
            End If
        End If
    End Sub

    Public Sub SaveSetting(fi As IO.FileInfo) Implements AlteTro.IKeyword.SaveSetting

        Dim x As New MAINInterface.clsXmlBuilder
        Dim strCheck As String = ""

        ' Writes "1" or "0", the two values LoadSetting accepts.
        x.Modify(fi.FullName, Me.GetType.Name, Title, "Active", IIf(Active = True, "1", "0"))

    End Sub

    ''' <summary>
    ''' Empty hook that derived keywords override to handle incoming device data.
    ''' </summary>
    Public Overridable Sub DataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems) Implements IKeyword.DataReceivedFromDevice

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

    End Sub
End Class
