' Displays one clsQueueItem as a coloured row in WPF, showing its text, a normalized copy of that
' text, and its bytes as hex. Assigning Data copies the item's Text, Direction, Value and
' IsSelected into dependency properties and subscribes to the item's SelectionChanged event. That
' keeps selection in step both ways: the row writes its IsSelected to the item, and the item's
' event writes back to the row. Changing Direction picks the colours, and changing Text recomputes
' TextNormalized. Dispose detaches the event from the current item.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ucHexRow
    Implements IDisposable

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        OnDirectionChanged(InOutEnum.Unknown, InOutEnum.Unknown)
    End Sub

#Region "Dependency Properties"

#Region "IsSelected Property"
    ''' <summary>
    ''' WPF raises OnIsSelectedChanged only when the value really changes. This stops the round trip
    ''' between row and item after a single pass.
    ''' </summary>
    Public Shared ReadOnly IsSelectedProperty As DependencyProperty = _
       DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(ucHexRow), _
       New FrameworkPropertyMetadata(False, AddressOf OnIsSelectedChanged))

    Public Property IsSelected() As Boolean
        Get
            Return CType(GetValue(IsSelectedProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    Private Shared Sub OnIsSelectedChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' The shared callback forwards the old value and the row's current value to the
        ' overridable instance method, so subclasses can react without registering metadata.
        CType(d, ucHexRow).OnIsSelectedChanged(CType(e.OldValue, Boolean), CType(d, ucHexRow).IsSelected)
    End Sub
    Protected Overridable Sub OnIsSelectedChanged(ByVal oldIsSelected As Boolean, ByVal newIsSelected As Boolean)
        ' With no Data assigned, the selection is kept only on the row itself.
        If Me.Data IsNot Nothing Then Me.Data.IsSelected = newIsSelected
    End Sub
#End Region

#Region "Data Property"
    Public Shared ReadOnly DataProperty As DependencyProperty = _
       DependencyProperty.Register("Data", GetType(clsQueueItem), GetType(ucHexRow), _
       New FrameworkPropertyMetadata(Nothing, AddressOf OnDataChanged))

    Public Property Data() As clsQueueItem
        Get
            Return DirectCast(GetValue(DataProperty), clsQueueItem)
        End Get
        Set(ByVal value As clsQueueItem)
            SetValue(DataProperty, value)
        End Set
    End Property

    Private Shared Sub OnDataChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, ucHexRow).OnDataChanged(CType(e.OldValue, clsQueueItem), CType(d, ucHexRow).Data)
    End Sub
    ''' <summary>
    ''' Moving the handler from the old item to the new one means only the current item can change
    ''' this row's selection.
    ''' </summary>
    Protected Overridable Sub OnDataChanged(ByVal oldData As clsQueueItem, ByVal newData As clsQueueItem)
        'Remove old handler
        If oldData IsNot Nothing Then RemoveHandler oldData.SelectionChanged, AddressOf SelectionChanged

        'Add new handler
        If newData IsNot Nothing Then
            ' These values are copied once. Nothing in this control reads Text, Direction or Value
            ' again, so later changes on the item show only after Data is reassigned. Assigning
            ' Nothing leaves the previous values on screen.
            Me.Text = newData.Text
            Me.Direction = newData.Direction
            ' The bytes of Value are shown as hex, with a "-" between bytes.
            Me.HexText = SELREREX.String.modString.ToHex(newData.Value, "-")
            ' Setting IsSelected here triggers OnIsSelectedChanged, which writes the same value
            ' back to the item.
            Me.IsSelected = newData.IsSelected
            AddHandler newData.SelectionChanged, AddressOf SelectionChanged
        End If
    End Sub
    ''' <summary>
    ''' Raised by the item when its selection changes elsewhere, so the row follows it.
    ''' </summary>
    Private Sub SelectionChanged(sender As clsQueueItem, NewIsSelected As Boolean)
        Me.IsSelected = NewIsSelected
    End Sub
#End Region

#Region "Direction Property"
    Public Shared ReadOnly DirectionProperty As DependencyProperty = _
       DependencyProperty.Register("Direction", GetType(InOutEnum), GetType(ucHexRow), _
       New FrameworkPropertyMetadata(InOutEnum.Unknown, AddressOf OnDirectionChanged))

    Public Property Direction() As InOutEnum
        Get
            Return CType(GetValue(DirectionProperty), InOutEnum)
        End Get
        Set(ByVal value As InOutEnum)
            SetValue(DirectionProperty, value)
        End Set
    End Property

    Private Shared Sub OnDirectionChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, ucHexRow).OnDirectionChanged(CType(e.OldValue, InOutEnum), CType(d, ucHexRow).Direction)
    End Sub
    Protected Overridable Sub OnDirectionChanged(ByVal oldDirection As InOutEnum, ByVal newDirection As InOutEnum)
        ' Sent rows are light grey with dark text, received rows are dark blue with light text,
        ' and anything else is light red. Direction defaults to Unknown, so assigning Unknown
        ' raises no callback; the constructor applies the Unknown colours.
        If newDirection = InOutEnum.ToDevice Then
            BackgroundColor = System.Windows.Media.Color.FromArgb(255, 220, 220, 220)
            ForegroundColor = System.Windows.Media.Color.FromArgb(255, 50, 50, 50)
        ElseIf newDirection = InOutEnum.FromDevice Then
            BackgroundColor = System.Windows.Media.Color.FromArgb(255, 0, 0, 150)
            ForegroundColor = System.Windows.Media.Color.FromArgb(255, 220, 220, 220)
        Else
            'InOutEnum.Unknown
            BackgroundColor = System.Windows.Media.Color.FromArgb(255, 250, 120, 120)
            ForegroundColor = System.Windows.Media.Color.FromArgb(255, 50, 50, 50)
        End If

    End Sub
#End Region

#Region "TextNormalized Property"

    ''' <summary>
    ''' There is no callback here; only OnTextChanged writes this value, so it always reflects the
    ''' latest Text.
    ''' </summary>
    Public Shared ReadOnly TextNormalizedProperty As DependencyProperty = _
    DependencyProperty.Register("TextNormalized", GetType(String), GetType(ucHexRow), _
    New FrameworkPropertyMetadata(""))

    Public Property TextNormalized() As String
        Get
            Return GetValue(TextNormalizedProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TextNormalizedProperty, value)
        End Set
    End Property

#End Region


#Region "ForegroundColor Property"
    ''' <summary>
    ''' The white defaults for both colours never show, because the constructor applies the Unknown
    ''' colours.
    ''' </summary>
    Public Shared ReadOnly ForegroundColorProperty As DependencyProperty = _
      DependencyProperty.Register("ForegroundColor", GetType(Color), GetType(ucHexRow), _
      New FrameworkPropertyMetadata(Colors.White))

    Public Property ForegroundColor() As Color
        Get
            Return CType(GetValue(ForegroundColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(ForegroundColorProperty, value)
        End Set
    End Property
#End Region

#Region "BackgroundColor Property"
    Public Shared ReadOnly BackgroundColorProperty As DependencyProperty = _
      DependencyProperty.Register("BackgroundColor", GetType(Color), GetType(ucHexRow), _
      New FrameworkPropertyMetadata(Colors.White))

    Public Property BackgroundColor() As Color
        Get
            Return CType(GetValue(BackgroundColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(BackgroundColorProperty, value)
        End Set
    End Property
#End Region

#Region "LineNumber Property"
    ''' <summary>
    ''' Starts at 0; nothing in this class sets it, so the code that hosts the row must assign it.
    ''' </summary>
    Public Shared ReadOnly LineNumberProperty As DependencyProperty = _
       DependencyProperty.Register("LineNumber", GetType(Integer), GetType(ucHexRow), _
       New FrameworkPropertyMetadata(0))

    Public Property LineNumber() As Integer
        Get
            Return CType(GetValue(LineNumberProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(LineNumberProperty, value)
        End Set
    End Property
#End Region

#Region "HexText Property"
    ''' <summary>
    ''' Written only by OnDataChanged; it changes again only when Data is reassigned.
    ''' </summary>
    Public Shared ReadOnly HexTextProperty As DependencyProperty = _
       DependencyProperty.Register("HexText", GetType(String), GetType(ucHexRow), _
       New FrameworkPropertyMetadata(""))

    Public Property HexText() As String
        Get
            Return CType(GetValue(HexTextProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(HexTextProperty, value)
        End Set
    End Property
#End Region


#Region "Text Property"
    Public Shared ReadOnly TextProperty As DependencyProperty = _
       DependencyProperty.Register("Text", GetType(String), GetType(ucHexRow), _
       New FrameworkPropertyMetadata("", AddressOf OnTextChanged))

    Public Property Text() As String
        Get
            Return CType(GetValue(TextProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(TextProperty, value)
        End Set
    End Property

    Private Shared Sub OnTextChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, ucHexRow).OnTextChanged(CType(e.OldValue, String), CType(d, ucHexRow).Text)
    End Sub
    Protected Overridable Sub OnTextChanged(ByVal oldText As String, ByVal newText As String)
        ' This runs on every Text change, including the one made by OnDataChanged.
        TextNormalized = ucRtb.StringNormalized(newText, False) 'do not change \r\n to vbcrlf !!!!
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Defaults to the system's default encoding; nothing in this class reads it.
    ''' </summary>
    Private _Enc As System.Text.Encoding = System.Text.Encoding.Default
    Public Property Enc() As System.Text.Encoding
        Get
            Return Me._Enc
        End Get
        Set
            Me._Enc = Value
        End Set
    End Property

#Region "IDisposable Support"
    ''' <summary>
    ''' Makes a second Dispose call do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Detaches the handler from the current item and records that Dispose has run.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The item's event holds a reference to this row, so detaching it lets the row be
                ' collected independently of the item.
                If Me.Data IsNot Nothing Then RemoveHandler Me.Data.SelectionChanged, AddressOf SelectionChanged
            End If
        End If
        ' The flag is set even when disposing is False, so a later Dispose(True) will not detach
        ' the handler.
        Me.disposedValue = True
    End Sub
#End Region

    Private Sub ucHexRow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

End Class
