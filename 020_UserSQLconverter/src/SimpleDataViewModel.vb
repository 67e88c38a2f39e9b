' Holds one frequency data record for WPF binding, with scalar properties that raise
' PropertyChanged only when their value really changes. A collection of FrequencySet items is
' watched, and so is each item's Frequency. Replacing the collection, changing its contents or
' editing an item's Frequency starts a background worker. The worker waits until 100 ms have
' passed since the last recorded change, then recalculates the frequency range, its display text
' and an MD5 hash of the item frequencies. The selection and protection flags are pushed down to
' the items.
Imports System.ComponentModel
Imports FrequencyInterfaceLibrary
Imports User_SQL_converter.TB.Math.modMath

Public Class SimpleDataViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Used as a debounce timer: DoWork only sleeps, and the real work runs in RunWorkerCompleted.
    ''' When the worker is started from the UI thread, that handler runs back on the UI thread, so
    ''' the bound properties are set there.
    ''' </summary>
    Private WithEvents BWCalcRange As New BackgroundWorker
    ''' <summary>
    ''' Time of the last collection change, polled by the worker thread. Each new change moves it
    ''' forward, which makes a running worker wait longer. Item Frequency edits start the worker
    ''' without moving this time.
    ''' </summary>
    Private _CalcRangeDate As Date = Date.Now
    Public StatisticCountLocalChanged As Boolean
    Public Loaded As Boolean = False
#Region "Events"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every setter below compares first and returns early, so this event fires only for real
    ''' changes.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub
#End Region

#Region "Database Fields"
    Private _Id As Integer = 0
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            If _Id = value Then Return
            _Id = value
            RaisePropertyChanged("Id")
        End Set
    End Property
    Private _DateCreated As Date = Date.Now
    Public Property DateCreated() As Date
        Get
            Return _DateCreated
        End Get
        Set(ByVal value As Date)
            If _DateCreated = value Then Return
            _DateCreated = value
            RaisePropertyChanged("DateCreated")
        End Set
    End Property
    ''' <summary>
    ''' WithEvents makes the Handles clause on _FrequencyItems_CollectionChanged follow whatever
    ''' collection this field holds. That includes one created lazily or assigned in the setter.
    ''' </summary>
    Private WithEvents _FrequencyItems As Collections.ObjectModel.ObservableCollection(Of FrequencySet)
    ''' <summary>
    ''' Lazily creates an empty collection, so readers never get Nothing. After FrequencyItems is
    ''' set to Nothing, the next read creates a fresh empty collection.
    ''' </summary>
    Private ReadOnly Property FrequencyItemsInstance As Collections.ObjectModel.ObservableCollection(Of FrequencySet)
        Get
            If _FrequencyItems Is Nothing Then
                _FrequencyItems = New Collections.ObjectModel.ObservableCollection(Of FrequencySet)
            End If
            Return _FrequencyItems
        End Get
    End Property
    Public Property FrequencyItems() As Collections.ObjectModel.ObservableCollection(Of FrequencySet)
        Get
            Return Me.FrequencyItemsInstance
        End Get
        Set(ByVal value As Collections.ObjectModel.ObservableCollection(Of FrequencySet))
            ' Assigning the same instance again does nothing: no rewiring, no recalculation and no
            ' event.
            If Object.ReferenceEquals(Me.FrequencyItemsInstance, value) Then Return
            ' Detaches from the outgoing items so that their later Frequency edits no longer
            ' restart the recalculation for this record.
            For Each item As FrequencySet In Me.FrequencyItemsInstance
                If item IsNot Nothing Then RemoveHandler item.PropertyChanged, AddressOf FrequencyItem_PropertyChanged
            Next
            _FrequencyItems = value
            If value IsNot Nothing Then
                For Each item As FrequencySet In value
                    If item IsNot Nothing Then AddHandler item.PropertyChanged, AddressOf FrequencyItem_PropertyChanged
                Next
            End If
            ' Moves the debounce time forward before starting the worker. If the worker is already
            ' busy, the running loop sees the new time and simply waits longer.
            _CalcRangeDate = Date.Now
            If Me.BWCalcRange.IsBusy = False Then
                Me.BWCalcRange.RunWorkerAsync()
            End If
            RaisePropertyChanged("FrequencyItems")
        End Set
    End Property

    Private _FrequencyMinimum As Double = 0
    Public Property FrequencyMinimum() As Double
        Get
            Return _FrequencyMinimum
        End Get
        Set(ByVal value As Double)
            If _FrequencyMinimum = value Then Return
            _FrequencyMinimum = value
            RaisePropertyChanged("FrequencyMinimum")
        End Set
    End Property
    Private _FrequencyMaximum As Double = 0
    Public Property FrequencyMaximum() As Double
        Get
            Return _FrequencyMaximum
        End Get
        Set(ByVal value As Double)
            If _FrequencyMaximum = value Then Return
            _FrequencyMaximum = value
            RaisePropertyChanged("FrequencyMaximum")
        End Set
    End Property
    Private _Title As String = ""
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            If _Title = value Then Return
            _Title = value
            RaisePropertyChanged("Title")
        End Set
    End Property
    Private _Description As String = ""
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            If _Description = value Then Return
            _Description = value
            RaisePropertyChanged("Description")
        End Set
    End Property
    Private _MatchColor As System.Windows.Media.Color = System.Windows.Media.Colors.Transparent
    Public Property MatchColor() As System.Windows.Media.Color
        Get
            Return _MatchColor
        End Get
        Set(ByVal value As System.Windows.Media.Color)
            If _MatchColor = value Then Return
            _MatchColor = value
            RaisePropertyChanged("MatchColor")
        End Set
    End Property
    Private _MatchDelta As Double = Double.MaxValue
    Public Property MatchDelta() As Double
        Get
            Return _MatchDelta
        End Get
        Set(ByVal value As Double)
            ' Rounds before comparing, so tiny differences do not raise events. For example,
            ' 0.1234564 and 0.1234561 both become 0.123456 and count as equal.
            value = Math.Round(value, 6)
            If _MatchDelta = value Then Return
            _MatchDelta = value
            RaisePropertyChanged("MatchDelta")
        End Set
    End Property
    Private _MeasureValuePercent As Double = 0
    Public Property MeasureValuePercent() As Double
        Get
            Return _MeasureValuePercent
        End Get
        Set(ByVal value As Double)
            If _MeasureValuePercent = value Then Return
            _MeasureValuePercent = value
            RaisePropertyChanged("MeasureValuePercent")
        End Set
    End Property
    Private _FrequencyRangeString As String = ""
    Public Property FrequencyRangeString() As String
        Get
            Return _FrequencyRangeString
        End Get
        Set(ByVal value As String)
            If _FrequencyRangeString = value Then Return
            _FrequencyRangeString = value
            RaisePropertyChanged("FrequencyRangeString")
        End Set
    End Property
    Private _StatisticCountLocal As Double = 0
    Public Property StatisticCountLocal() As Double
        Get
            Return _StatisticCountLocal
        End Get
        Set(ByVal value As Double)
            ' Caps the count at Integer.MaxValue - 1 (2147483646). A value of 3e9 is stored as
            ' 2147483646, while negative values pass through unchanged.
            value = Math.Min(Integer.MaxValue - 1, value)
            If _StatisticCountLocal = value Then Return
            _StatisticCountLocal = value
            RaisePropertyChanged("StatisticCountLocal")
        End Set
    End Property
    Private _StatisticCountPublic As Double = 0
    Public Property StatisticCountPublic() As Double
        Get
            Return _StatisticCountPublic
        End Get
        Set(ByVal value As Double)
            ' Same cap as StatisticCountLocal: anything above 2147483646 is stored as 2147483646.
            value = Math.Min(Integer.MaxValue - 1, value)
            If _StatisticCountPublic = value Then Return
            _StatisticCountPublic = value
            RaisePropertyChanged("StatisticCountPublic")
        End Set
    End Property
    Private _Tags As String = ""
    Public Property Tags() As String
        Get
            Return _Tags
        End Get
        Set(ByVal value As String)
            If _Tags = value Then Return
            _Tags = value
            RaisePropertyChanged("Tags")
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds Tags as a comma list with no duplicates. Existing entries have ';' replaced by '-',
    ''' and empty entries are dropped. Then value is appended unless it is already present, compared
    ''' case-sensitively. For example, Tags "a,b;c,,a" plus "d" gives "a,b-c,d," in the usual
    ''' enumeration order. The new value itself is not cleaned, and a Nothing value throws from the
    ''' dictionary.
    ''' </summary>
    Public Sub AddTag(value As String)
        Dim tmpHash As New Dictionary(Of String, Object)
        For Each key In Tags.Split(","c)
            key = key.Replace(";", "-")
            If (String.IsNullOrEmpty(key) = False) Then
                If tmpHash.ContainsKey(key) = False Then
                    tmpHash.Add(key, Nothing)
                End If
            End If
        Next
        If tmpHash.ContainsKey(value) = False Then
            tmpHash.Add(value, Nothing)
        End If
        Dim tmpTag = ""
        For Each key In tmpHash.Keys
            ' Every key, the last one included, is followed by a comma, so the stored text always
            ' ends with ','.
            tmpTag &= key & ","
        Next
        Tags = tmpTag
    End Sub
    Private _UniqueHash As String = ""
    Public Property UniqueHash() As String
        Get
            Return _UniqueHash
        End Get
        Set(ByVal value As String)
            If _UniqueHash = value Then Return
            _UniqueHash = value
            RaisePropertyChanged("UniqueHash")
        End Set
    End Property
    Private _IsSelected As Boolean
    Public Property IsSelected() As Boolean
        Get
            Return _IsSelected
        End Get
        Set(ByVal value As Boolean)
            If _IsSelected = value Then Return
            _IsSelected = value
            ' Items are updated before the event is raised, so listeners of IsSelected already see
            ' consistent items.
            UpdateSelectionToItems()
            RaisePropertyChanged("IsSelected")
        End Set
    End Property
    Private Sub UpdateSelectionToItems()
        For Each value In Me.FrequencyItemsInstance
            If value IsNot Nothing Then
                value.IsSelected = Me._IsSelected
            End If
        Next
    End Sub
    Private _IsProtected As Boolean
    Public Property IsProtected() As Boolean
        Get
            Return _IsProtected
        End Get
        Set(ByVal value As Boolean)
            If _IsProtected = value Then Return
            _IsProtected = value
            UpdateVisibleToItems()
            RaisePropertyChanged("IsProtected")
        End Set
    End Property
    ''' <summary>
    ''' Copies the record's IsProtected flag onto every item in the collection.
    ''' </summary>
    Private Sub UpdateVisibleToItems()
        For Each value In Me.FrequencyItemsInstance
            value.IsProtected = Me._IsProtected
        Next
    End Sub
    Private _ProtectionFrequencyKey As String = ""
    Public Property ProtectionFrequencyKey() As String
        Get
            Return _ProtectionFrequencyKey
        End Get
        Set(ByVal value As String)
            If _ProtectionFrequencyKey = value Then Return
            _ProtectionFrequencyKey = value
            RaisePropertyChanged("ProtectionFrequencyKey")
        End Set
    End Property
    Private _Manufacturer As String = ""
    Public Property Manufacturer() As String
        Get
            Return _Manufacturer
        End Get
        Set(ByVal value As String)
            If _Manufacturer = value Then Return
            _Manufacturer = value
            RaisePropertyChanged("Manufacturer")
        End Set
    End Property
    Private _ManufacturerUrl As String = ""
    Public Property ManufacturerUrl() As String
        Get
            Return _ManufacturerUrl
        End Get
        Set(ByVal value As String)
            If _ManufacturerUrl = value Then Return
            _ManufacturerUrl = value
            RaisePropertyChanged("ManufacturerUrl")
        End Set
    End Property

    ''' <summary>
    ''' Joins each non-null item's Frequency as "value;", swapping the culture's decimal separator
    ''' from DecimalPoint() for '.'. In a comma culture, 440 and 432.5 give "440;432.5;". The MD5 of
    ''' the ASCII bytes is written as 32 lowercase hex characters. Item order changes the hash, and
    ''' an empty collection hashes the empty string.
    ''' </summary>
    Public Sub CalcHashId()
        Dim tmpOldHash = ""
        For Each value In FrequencyItemsInstance
            If value IsNot Nothing Then
                tmpOldHash &= value.Frequency.ToString.Replace(DecimalPoint(), ".") & ";"
            End If
        Next
        Using md5Obj As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Dim tmpHash As Byte()
            tmpHash = md5Obj.ComputeHash(System.Text.Encoding.ASCII.GetBytes(tmpOldHash))
            tmpOldHash = ""
            For i As Integer = 0 To tmpHash.Length - 1
                tmpOldHash &= tmpHash(i).ToString("x2")
            Next
        End Using
        UniqueHash = tmpOldHash
    End Sub
    ''' <summary>
    ''' The helper fills the minimum, maximum and bandwidth locals from the items. The values are
    ''' narrowed to Single before formatting.
    ''' </summary>
    Public Sub CalcRange()
        Dim tmpMinimum As Double, tmpMaximum As Double, tmpBandwidth As Double
        Helper.FrequencyHelper.GetFreqencyRange(FrequencyItems, tmpMinimum, tmpMaximum, tmpBandwidth)
        FrequencyMinimum = tmpMinimum
        FrequencyMaximum = tmpMaximum
        Dim tmpMinimumString As String = HzToKhzMhz(CSng(tmpMinimum), False)
        Dim tmpMaximumString As String = HzToKhzMhz(CSng(tmpMaximum), False)

        ' A bandwidth of zero or less, such as a single frequency, shows only the minimum;
        ' otherwise the text is "min - max".
        If tmpBandwidth <= 0 Then
            FrequencyRangeString = tmpMinimumString
        Else
            FrequencyRangeString = tmpMinimumString & " - " & tmpMaximumString
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Each change resets the debounce time, starts the worker if it is idle, and re-applies
    ''' IsSelected so that added items take on the record's current selection. Handlers are then
    ''' moved from removed items to added ones. On Reset, as after Clear, OldItems is Nothing, so
    ''' nothing is detached here.
    ''' </summary>
    Private Sub _FrequencyItems_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _FrequencyItems.CollectionChanged
        _CalcRangeDate = Date.Now
        If Me.BWCalcRange.IsBusy = False Then
            Me.BWCalcRange.RunWorkerAsync()
        End If
        UpdateSelectionToItems()
        If e.OldItems IsNot Nothing Then
            For Each value As FrequencySet In e.OldItems
                RemoveHandler value.PropertyChanged, AddressOf FrequencyItem_PropertyChanged
            Next
        End If
        If e.NewItems IsNot Nothing Then
            For Each value As FrequencySet In e.NewItems
                AddHandler value.PropertyChanged, AddressOf FrequencyItem_PropertyChanged
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only a change to Frequency triggers recalculation; other item properties are ignored.
    ''' </summary>
    Private Sub FrequencyItem_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Frequency" Then
            If Me.BWCalcRange.IsBusy = False Then
                Me.BWCalcRange.RunWorkerAsync()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Polls every 10 ms until more than 100 ms have passed since _CalcRangeDate. Changes at t=0
    ''' and t=60 ms let the loop end at about t=170 ms, so a burst of edits leads to one
    ''' recalculation.
    ''' </summary>
    Private Sub BWCalcRange_DoWork(sender As Object, e As DoWorkEventArgs) Handles BWCalcRange.DoWork
        Do
            If (Date.Now.Subtract(_CalcRangeDate).TotalMilliseconds > 100) Then
                Exit Do
            End If
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Runs after the wait. The range is computed first, then the hash, both from the collection as
    ''' it is at this moment.
    ''' </summary>
    Private Sub BWCalcRange_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWCalcRange.RunWorkerCompleted
        CalcRange()
        CalcHashId()
    End Sub

    ''' <summary>
    ''' Wraps the comma-separated tags in ';' and does a case-insensitive substring search, so
    ''' partial matches also count. With Tags "Red,Blue,", both "blue" and "lu" return True.
    ''' </summary>
    Function ContainsTag(value As String)
        Return (";" & Me.Tags.ToLower & ";").Contains(value.ToLower)
    End Function
End Class
