''' <summary>
''' Holds a typed value for a plugin display and keeps it in step with a clsGuiInfo editor. Values
''' come in through the Value setter. It trims them with the subclass's TrimValue, stores only real
''' changes, pushes their text to the editor through ValueToString and raises OnPropertyChanged.
''' Edits made in the editor come back through GuiInfoValueChanged, which parses them with
''' StringToValue and reuses the same setter. Assigning GuiInfo moves the ValueChanged handler to
''' the new editor, and the value-info used for trimming is created lazily from the runtime type of
''' the stored value.
''' </summary>
Public MustInherit Class clsNumericUpDownGeneric(Of T)
    Inherits MAINInterface.TB.Projects.PluginManager.clsDspTemplate
    Private _GuiInfo As MAINInterface.TB.Projects.PluginManager.clsGuiInfo
    Protected _ValueInfo As MAINInterface.TB.Projects.PluginManager.IValueInfo
    Protected _Value As T 'Hold the outputvalue
    Protected MustOverride Function TrimValue(ByVal ValueToTrim As T) As T
    Protected MustOverride Function ValueToString(ByVal Value As T) As String
    Protected MustOverride Function StringToValue(ByVal Text As String) As T
    Public Property GuiInfo() As MAINInterface.TB.Projects.PluginManager.clsGuiInfo
        Get
            Return _GuiInfo
        End Get
        Set(ByVal Value As MAINInterface.TB.Projects.PluginManager.clsGuiInfo)
            ' Unhooking the old editor first stops it from still writing into this value after it
            ' has been replaced.
            If _GuiInfo IsNot Nothing Then RemoveHandler _GuiInfo.ValueChanged, AddressOf GuiInfoValueChanged
            _GuiInfo = Value
            ' Hooks the new editor, or builds and hooks a fresh one when Nothing was assigned.
            CompleteGuiInfo(_GuiInfo)
        End Set
    End Property
    Public Property ValueInfoString() As String
        Get
            CheckValueInfo()
            ' If no value-info matched the value's type, the settings read as an empty string.
            If _ValueInfo Is Nothing Then Return String.Empty
            Return _ValueInfo.ValueSettingsString
        End Get
        Set(ByVal value As String)
            CheckValueInfo()
            _ValueInfo.ValueSettingsString = value
            ' The new settings are then handed to the editor, which is created first if none
            ' exists.
            If _GuiInfo Is Nothing Then InitGuiInfo()
            _GuiInfo.ValueInfo = _ValueInfo
        End Set
    End Property
    ''' <summary>
    ''' Creates the value-info only once. The type tests look at the current runtime value of
    ''' _Value, and a value-info created here starts from a fixed default settings string.
    ''' </summary>
    Private Sub CheckValueInfo()
        Dim isNew As Boolean = False
        If _ValueInfo IsNot Nothing Then Return
        If TypeOf _Value Is Single Then _ValueInfo = New MAINInterface.TB.Projects.PluginManager.ValueInfoSingle : isNew = True
        If TypeOf _Value Is SizeF Then _ValueInfo = New MAINInterface.TB.Projects.PluginManager.ValueInfoSizeF : isNew = True
        If TypeOf _Value Is RectangleF Then _ValueInfo = New MAINInterface.TB.Projects.PluginManager.ValueInfoRectangleF : isNew = True
        If TypeOf _Value Is String Then _ValueInfo = New MAINInterface.TB.Projects.PluginManager.ValueInfoString : isNew = True
        If isNew Then _ValueInfo.ValueSettingsString = "MINIMUM;MAXIMUM;INTERVAL;DEFAULT;OPTIONLIST"
    End Sub

    Public Overridable Property Value() As T
        Get
            Return _Value
        End Get
        Set(ByVal Value As T)
            Dim newValue As T = TrimValue(Value)
            ' _Value is stored before the editor text is set, so an editor change that parses back
            ' to the same value compares equal here and goes no further.
            If Not MyEquals(newValue, _Value) Then
                Dim oldValue As T = _Value
                _Value = newValue
                Try
                    'Guiinfo cannot handle some values yet: so protect for it...
                    GuiInfo.ValueText = ValueToString(_Value)
                Catch ex As Exception
                    Debug.WriteLine("Error while setting value on GuiInfo in clsNumericUpDownGeneric: " & ex.Message)
                End Try
                ' Only a real change reaches the notification, keyed by this object's Guid.
                MyBase.OnPropertyChanged(MyBase.Guid)
            End If
        End Set
    End Property
    Private Function MyEquals(ByVal O1 As T, ByVal O2 As T) As Boolean
        ' Numeric values, including numeric-looking strings, are compared with late-bound =, so
        ' 1.5 against 1.5 gives True. Otherwise Nothing equals only Nothing.
        If IsNumeric(O1) Then Return CObj(O1) = CObj(O2)
        If O1 Is Nothing And O2 IsNot Nothing Then Return False
        If O1 IsNot Nothing And O2 Is Nothing Then Return False
        If O1 Is Nothing And O2 Is Nothing Then Return True
        Return O1.Equals(O2)
    End Function
    ''' <summary>
    ''' Every instance starts with a fresh editor that is already hooked to GuiInfoValueChanged.
    ''' </summary>
    Public Sub New()
        ClassDescription = "A value to share"
        'Default value changed eventhandler
        InitGuiInfo()
    End Sub


    Public Sub CompleteGuiInfo(ByVal GuiInfo As MAINInterface.TB.Projects.PluginManager.clsGuiInfo)
        ' A Nothing editor is replaced by a new one, which InitGuiInfo hooks through the property.
        If GuiInfo Is Nothing Then InitGuiInfo() Else AddHandler _GuiInfo.ValueChanged, AddressOf GuiInfoValueChanged
    End Sub
    Public Sub InitGuiInfo(ByVal Title As String)
        InitGuiInfo()
        GuiInfo.Title = Title
    End Sub
    ''' <summary>
    ''' Goes through the GuiInfo property, which unhooks the old editor and hooks the new one.
    ''' </summary>
    Public Sub InitGuiInfo()
        'Init guiinfo
        GuiInfo = New MAINInterface.TB.Projects.PluginManager.clsGuiInfo
        GuiInfo.ValueText = "0" 'Cause it doesn't always work otherwise
        GuiInfo.Title = String.Empty
    End Sub

    Protected Overridable Sub GuiInfoValueChanged(ByVal Gi As MAINInterface.TB.Projects.PluginManager.clsGuiInfo, ByVal NewValue As String)
        ' Editor text goes through the same trim-and-compare path as values set from code.
        Value = StringToValue(NewValue)
    End Sub
End Class
