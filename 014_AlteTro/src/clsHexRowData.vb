' Wraps a clsQueueItem as a bindable WPF row for a hex/text view, and adds two value converters
' that turn row state into brushes. Assigning Data unhooks the old item, copies the new item's
' text, direction, hex bytes, ASCII form, encoding, date and value length into notifying
' properties through UpdateDatas, and then subscribes to its SelectionChanged. Selection flows
' both ways: the item's event updates IsSelected, and setting IsSelected writes back to the item.
' Some setters derive other properties: Text sets TextNormalized, and Direction sets
' StateImageUrl.
Imports System.ComponentModel
Imports AlteTro.ucRtb
Imports AlteTro.TB.String.modString

Public Class clsHexRowData
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub RaisePropertyChanged(Title As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Title))
    End Sub
    Private Property _DataInfo As String
    Public Property DataInfo As String
        Get
            Return _DataInfo
        End Get
        Set(value As String)
            ' Is compares string references, so an equal string held in a different instance still
            ' counts as a change and raises the event.
            If _DataInfo Is value Then Exit Property
            _DataInfo = value
            RaisePropertyChanged("DataInfo")
        End Set
    End Property

    Private Property _ASCII As String
    Public Property ASCII As String
        Get
            Return Me._ASCII
        End Get
        Set(value As String)
            If Me._ASCII Is value Then Exit Property
            Me._ASCII = value
            Me.RaisePropertyChanged("ASCII")
        End Set
    End Property

    Private Property _EncodingString As String
    Public Property EncodingString As String
        Get
            Return Me._EncodingString
        End Get
        Set(value As String)
            If Me._EncodingString Is value Then Exit Property
            Me._EncodingString = value
            Me.RaisePropertyChanged("EncodingString")
        End Set
    End Property

    Private Property _DateOfEntry As Date
    Public Property DateOfEntry As Date
        Get
            Return Me._DateOfEntry
        End Get
        Set(value As Date)
            If Me._DateOfEntry = value Then Exit Property
            Me._DateOfEntry = value
            Me.RaisePropertyChanged("DateOfEntry")
        End Set
    End Property

    Private Property _IsSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            If _IsSelected = value Then Exit Property
            _IsSelected = value
            ' This pushes the row's selection into the item. If the item answers through
            ' SelectionChanged, the guard above ends the loop, because _IsSelected already holds
            ' the new value.
            If Data IsNot Nothing Then Data.IsSelected = _IsSelected
            RaisePropertyChanged("IsSelected")
        End Set
    End Property

    Private Property _Data As clsQueueItem
    Public Property Data As clsQueueItem
        Get
            Return _Data
        End Get
        Set(value As clsQueueItem)
            If _Data Is value Then Exit Property
            ' The old item is unhooked first, so its selection changes no longer reach this row.
            If _Data IsNot Nothing Then RemoveHandler _Data.SelectionChanged, AddressOf SelectionChanged
            _Data = value
            If _Data IsNot Nothing Then
                ' Row fields are filled before selection is synced. The handler is attached last,
                ' so the write-back done through IsSelected is not echoed to this row.
                UpdateDatas()
                IsSelected = _Data.IsSelected
                AddHandler _Data.SelectionChanged, AddressOf SelectionChanged
            End If
            RaisePropertyChanged("Data")
        End Set
    End Property
    ''' <summary>
    ''' Copies every display field from _Data. With no item it resets them to blanks, Unknown and
    ''' "NOTHING" instead.
    ''' </summary>
    Private Sub UpdateDatas()
        If _Data IsNot Nothing Then
            Me.Text = _Data.Text
            Me.Direction = _Data.Direction
            ' This runs after Text is assigned, because ASCII is computed from the row's Text
            ' rather than from the item.
            Me.ASCII = StringAsciis(Me.Text)
            ' Bytes are joined with "-" between them.
            Me.HexText = ToHex(_Data.Value, "-")
            Me.EncodingString = "Codepage: " & Data.Encoding.CodePage & ", Encoding name: " & Data.Encoding.EncodingName
            ' This goes through the property, so changing Data raises PropertyChanged for
            ' DateOfEntry.
            Me.DateOfEntry = Me.Data.DateOfEntry
            ' DataInfo shows the length of Value, for example "5" for a five-element value. A
            ' missing value shows the marker "NOTHING".
            If _Data.Value Is Nothing Then
                Me.DataInfo = "NOTHING"
                Exit Sub
            End If
            Me.DataInfo = _Data.Value.Length.ToString
            Exit Sub
        End If
        Me.Text = ""
        Me.ASCII = ""
        ' Unknown maps to the DeviceTitle.png state image through the Direction setter.
        Me.Direction = InOutEnum.Unknown
        Me.HexText = ""
        ' Nothing here gives the default Date value.
        Me.DateOfEntry = Nothing
        Me.DataInfo = "NOTHING"
    End Sub
    Private Sub EncodingChanged(ByVal sender As clsQueueItem)
        UpdateDatas()
    End Sub
    ''' <summary>
    ''' Handles the item's SelectionChanged event so that selection made on the item shows on this
    ''' row.
    ''' </summary>
    Private Sub SelectionChanged(ByVal sender As clsQueueItem, ByVal NewIsSelected As Boolean)
        IsSelected = NewIsSelected
    End Sub

    Private _Direction As InOutEnum
    Public Property Direction As InOutEnum
        Get
            Return _Direction
        End Get
        Set(value As InOutEnum)
            If _Direction = value Then Exit Property
            _Direction = value
            Dim S1 As String = "pack://application:,,,/images/State/"
            Dim S2 As String = ""
            ' A direction not listed leaves S2 empty, so the URI names the folder itself.
            Select Case _Direction
                Case InOutEnum.Unknown
                    S2 = "DeviceTitle.png"
                Case InOutEnum.FromDevice
                    S2 = "FromDevice.png"
                Case InOutEnum.ToDevice
                    S2 = "ToDevice.png"
            End Select
            ' The image URI is updated before Direction is announced, so both are current when
            ' listeners react.
            Me.StateImageUrl = New System.Uri(S1 & S2, System.UriKind.RelativeOrAbsolute)
            RaisePropertyChanged("Direction")
        End Set
    End Property


    Private _TextNormalized As String = ""
    Public Property TextNormalized As String
        Get
            Return _TextNormalized
        End Get
        Set(value As String)
            If _TextNormalized = value Then Exit Property
            _TextNormalized = value
            RaisePropertyChanged("TextNormalized")
        End Set
    End Property

    Private _LineNumber As Integer
    Public Property LineNumber As Integer
        Get
            Return _LineNumber
        End Get
        Set(ByVal value As Integer)
            If _LineNumber = value Then Exit Property
            _LineNumber = value
            RaisePropertyChanged("LineNumber")
        End Set
    End Property

    Private _HexText As String
    Public Property HexText As String
        Get
            Return _HexText
        End Get
        Set(ByVal value As String)
            If _HexText = value Then Exit Property
            _HexText = value
            RaisePropertyChanged("HexText")
        End Set
    End Property

    Private _Text As String
    Public Property Text As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            If _Text = value Then Exit Property
            _Text = value
            ' The normalized copy is recomputed on every real text change, and it raises its own
            ' notification.
            TextNormalized = StringNormalized(_Text, False)
            RaisePropertyChanged("Text")
        End Set
    End Property

    Private _StateImageUrl As Uri
    Public Property StateImageUrl As Uri
        Get
            Return _StateImageUrl
        End Get
        Set(value As Uri)
            ' The Uri = operator compares the URIs by value, not by reference.
            If _StateImageUrl = value Then Exit Property
            _StateImageUrl = value
            RaisePropertyChanged("StateImageUrl")
        End Set
    End Property
    Public Sub New()
        ' Assigning an empty item fills every field and attaches the selection handler, so a new
        ' row starts in a consistent state.
        Data = New clsQueueItem
    End Sub

End Class

''' <summary>
''' Picks a background brush. A True Boolean gives yellow, a FromDevice direction gives dark blue
''' (0, 0, 150), and every other value gives white.
''' </summary>
Public Class clsIsSelectedColorConverter
    Implements System.Windows.Data.IValueConverter
    ''' <summary>
    ''' The brushes are created once per converter instance and returned every time, not built on
    ''' each conversion.
    ''' </summary>
    Dim Normal As New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White)
    Dim Yellow As New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Yellow)
    Dim FromDevice As New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 0, 0, 150))
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If TypeOf value Is Boolean Then
            If CBool(value) Then Return Yellow
        End If
        If TypeOf value Is InOutEnum Then
            ' The boxed enum goes through CInt before it is compared with the FromDevice member.
            If CInt(value) = InOutEnum.FromDevice Then Return FromDevice
        End If
        Return Normal
    End Function

    ''' <summary>
    ''' Returns True only for a SolidColorBrush whose colour equals Yellow. The blue and white
    ''' brushes, and any other type, give False.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        If TypeOf value Is System.Windows.Media.SolidColorBrush Then
            If DirectCast(value, System.Windows.Media.SolidColorBrush).Color = System.Windows.Media.Colors.Yellow Then Return True
        End If
        Return False
    End Function
End Class

''' <summary>
''' Foreground counterpart with the same checks. True gives white, FromDevice gives light grey
''' (220), and everything else gives dark grey (50).
''' </summary>
Public Class clsIsSelectedColorConverterForeground
    Implements System.Windows.Data.IValueConverter
    Dim Normal As New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 50, 50, 50))
    Dim Yellow As New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White)
    Dim FromDevice As New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 220, 220, 220))
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If TypeOf value Is Boolean Then
            If CBool(value) Then Return Yellow
        End If
        If TypeOf value Is InOutEnum Then
            If CInt(value) = InOutEnum.FromDevice Then Return FromDevice
        End If
        Return Normal
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        If TypeOf value Is System.Windows.Media.SolidColorBrush Then
            ' As in the background converter, True comes back only for a brush whose colour is
            ' exactly Yellow.
            If DirectCast(value, System.Windows.Media.SolidColorBrush).Color = System.Windows.Media.Colors.Yellow Then Return True
        End If
        Return False
    End Function
End Class
