' Holds one database entry: a collection of frequency items plus descriptive text, match results,
' statistics and flags, with each setter raising PropertyChanged only when the value actually
' changes. Replacing the collection, changing its contents, or changing an item's Frequency starts
' BWCalcRange, which waits until 100 ms have passed since _CalcRangeDate. When the worker
' completes, CalcRange refreshes the minimum, the maximum and the range text, and CalcHashId
' rebuilds UniqueHash. _HookedItems records which items carry the item handler, so it can be
' detached when items leave. The IsSelected and IsProtected flags set here are pushed down to the
' items.
Imports System.ComponentModel
Imports FrequencyInterfaceLibrary
Imports System.Collections.ObjectModel
Imports FrequencyInterfaceLibrary.Helper
Imports INPUT___SimpleDatabase.TB.Math

Public Class SimpleDataViewModel
    Implements INotifyPropertyChanged
    Public StatisticCountLocalChanged As Boolean

    ''' <summary>
    ''' Debounce timer rather than a calculator: DoWork only sleeps, and the real work runs in
    ''' RunWorkerCompleted.
    ''' </summary>
    Private WithEvents BWCalcRange As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Time of the last collection change or replacement. A change at t=0 followed by another at
    ''' t=60 ms while the worker runs moves its finish to about t=160 ms.
    ''' </summary>
    Private _CalcRangeDate As Date = Date.Now
    Public Loaded As Boolean = False

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Callers pass the property name as a literal, which must match the property's name for
    ''' bindings to refresh.
    ''' </summary>
    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private _Id As Integer = 0
    Public Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            ' The equality check suppresses redundant notifications, as in every setter of this
            ' class.
            If _Id = value Then Return
            _Id = value
            RaisePropertyChanged("Id")
        End Set
    End Property

    Private _DateCreated As Date = Date.Now
    Public Property DateCreated As Date
        Get
            Return _DateCreated
        End Get
        Set(value As Date)
            If _DateCreated = value Then Return
            _DateCreated = value
            RaisePropertyChanged("DateCreated")
        End Set
    End Property


    ''' <summary>
    ''' Because the field is WithEvents, the Handles clause on _FrequencyItems_CollectionChanged
    ''' follows whichever collection is assigned here.
    ''' </summary>
    Private WithEvents _FrequencyItems As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
    ''' <summary>
    ''' Items whose PropertyChanged currently points at FrequencyItem_PropertyChanged, kept so
    ''' handlers can be removed after the items have left the collection.
    ''' </summary>
    Private ReadOnly _HookedItems As New List(Of FrequencyInterfaceLibrary.FrequencySet)
    ''' <summary>
    ''' Detaching every recorded item before attaching the current ones means repeated calls never
    ''' attach a handler twice; Nothing entries are skipped.
    ''' </summary>
    Private Sub HookItems()
        For Each item In _HookedItems
            RemoveHandler item.PropertyChanged, AddressOf FrequencyItem_PropertyChanged
        Next
        _HookedItems.Clear()
        For Each item In FrequencyItemsInstance
            If item Is Nothing Then Continue For
            AddHandler item.PropertyChanged, AddressOf FrequencyItem_PropertyChanged
            _HookedItems.Add(item)
        Next
    End Sub
    ''' <summary>
    ''' Created lazily, so if Nothing is assigned to FrequencyItems, the next read replaces it with
    ''' a new empty collection.
    ''' </summary>
    Private ReadOnly Property FrequencyItemsInstance As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            If _FrequencyItems Is Nothing Then _FrequencyItems = New ObservableCollection(Of FrequencySet)
            Return _FrequencyItems
        End Get
    End Property
    Public Property FrequencyItems As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)
        Get
            Return FrequencyItemsInstance
        End Get
        Set(value As ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet))
            If FrequencyItemsInstance Is value Then Return
            ' Assigning the WithEvents field moves the CollectionChanged handler to the new
            ' collection. Items already in it raise no CollectionChanged, so they are hooked here
            ' and a recalculation is scheduled.
            _FrequencyItems = value
            HookItems()
            _CalcRangeDate = Date.Now
            If BWCalcRange.IsBusy = False Then BWCalcRange.RunWorkerAsync()
            RaisePropertyChanged("FrequencyItems")
        End Set
    End Property

    Private _FrequencyMinimum As Double = 0
    Public Property FrequencyMinimum As Double
        Get
            Return _FrequencyMinimum
        End Get
        Set(value As Double)
            If _FrequencyMinimum = value Then Return
            _FrequencyMinimum = value
            RaisePropertyChanged("FrequencyMinimum")
        End Set
    End Property

    Private _FrequencyMaximum As Double = 0
    Public Property FrequencyMaximum As Double
        Get
            Return _FrequencyMaximum
        End Get
        Set(value As Double)
            If _FrequencyMaximum = value Then Return
            _FrequencyMaximum = value
            RaisePropertyChanged("FrequencyMaximum")
        End Set
    End Property


    Private _Title As String = ""
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            If _Title = value Then Return
            _Title = value
            RaisePropertyChanged("Title")
        End Set
    End Property

    Private _Description As String = ""
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            If _Description = value Then Return
            _Description = value
            RaisePropertyChanged("Description")
        End Set
    End Property

    Private _SoftwareTitle As String = ""
    Public Property SoftwareTitle As String
        Get
            Return _SoftwareTitle
        End Get
        Set(value As String)
            If _SoftwareTitle = value Then Return
            _SoftwareTitle = value
            RaisePropertyChanged("SoftwareTitle")
        End Set
    End Property

    Private _MatchColor As System.Windows.Media.Color = System.Windows.Media.Colors.Transparent
    Public Property MatchColor As System.Windows.Media.Color
        Get
            Return _MatchColor
        End Get
        Set(value As System.Windows.Media.Color)
            If _MatchColor = value Then Return
            _MatchColor = value
            RaisePropertyChanged("MatchColor")
        End Set
    End Property

    Private _MatchDelta As Double = Double.MaxValue
    Public Property MatchDelta As Double
        Get
            Return _MatchDelta
        End Get
        Set(value As Double)
            ' The value is rounded to 6 decimals, and anything below 0.0001 becomes 0. For
            ' example, 0.1234567 is stored as 0.123457, while 0.00005 and -3 are both stored as 0.
            value = Math.Round(value, 6)
            If value < 0.0001 Then value = 0
            If _MatchDelta = value Then Return
            _MatchDelta = value
            RaisePropertyChanged("MatchDelta")
        End Set
    End Property

    Private _MatchBestFrequencyString As String = ""
    Public Property MatchBestFrequencyString As String
        Get
            Return _MatchBestFrequencyString
        End Get
        Set(value As String)
            If _MatchBestFrequencyString = value Then Return
            _MatchBestFrequencyString = value
            RaisePropertyChanged("MatchBestFrequencyString")
        End Set
    End Property

    Private _MeasureValuePercent As Double = 0.0
    Public Property MeasureValuePercent As Double
        Get
            Return _MeasureValuePercent
        End Get
        Set(value As Double)
            If _MeasureValuePercent = value Then Return
            _MeasureValuePercent = value
            RaisePropertyChanged("MeasureValuePercent")
        End Set
    End Property

    Private _FrequencyRangeString As String = ""
    Public Property FrequencyRangeString As String
        Get
            Return _FrequencyRangeString
        End Get
        Set(value As String)
            If _FrequencyRangeString = value Then Return
            _FrequencyRangeString = value
            RaisePropertyChanged("FrequencyRangeString")
        End Set
    End Property

    Private _StatisticCountLocal As Double = 0
    Public Property StatisticCountLocal As Double
        Get
            Return _StatisticCountLocal
        End Get
        Set(value As Double)
            ' The count is capped at Integer.MaxValue - 1, so 3e9 is stored as 2147483646.
            value = Math.Min(Integer.MaxValue - 1, value)
            If _StatisticCountLocal = value Then Return
            _StatisticCountLocal = value
            RaisePropertyChanged("StatisticCountLocal")
        End Set
    End Property

    Private _StatisticCountPublic As Double = 0
    Public Property StatisticCountPublic As Double
        Get
            Return _StatisticCountPublic
        End Get
        Set(value As Double)
            value = Math.Min(Integer.MaxValue - 1, value)
            If _StatisticCountPublic = value Then Return
            _StatisticCountPublic = value
            RaisePropertyChanged("StatisticCountPublic")
        End Set
    End Property

    Private _Tags As String = ""
    Public Property Tags As String
        Get
            Return _Tags
        End Get
        Set(value As String)
            If _Tags = value Then Return
            _Tags = value
            RaisePropertyChanged("Tags")
        End Set
    End Property

    Private _UniqueHash As String = ""
    Public Property UniqueHash As String
        Get
            Return _UniqueHash
        End Get
        Set(value As String)
            If _UniqueHash = value Then Return
            _UniqueHash = value
            RaisePropertyChanged("UniqueHash")
        End Set
    End Property

    Private _IsSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            If _IsSelected = value Then Return
            _IsSelected = value
            ' Items receive the new flag before listeners are notified.
            UpdateSelectionToItems()
            RaisePropertyChanged("IsSelected")
        End Set
    End Property
    Private Sub UpdateSelectionToItems()
        For Each item In FrequencyItemsInstance
            If item Is Nothing = False Then item.IsSelected = _IsSelected
        Next
    End Sub

    Private _IsProtected As Boolean
    Public Property IsProtected As Boolean
        Get
            Return _IsProtected
        End Get
        Set(value As Boolean)
            If _IsProtected = value Then Return
            _IsProtected = value
            UpdateVisibleToItems()
            RaisePropertyChanged("IsProtected")
        End Set
    End Property
    Private Sub UpdateVisibleToItems()
        For Each item As FrequencyInterfaceLibrary.FrequencySet In FrequencyItemsInstance
            ' Every item gets the view model's protection flag.
            item.IsProtected = _IsProtected
        Next
    End Sub

    Private _ProtectionFrequencyKey As String = ""
    Public Property ProtectionFrequencyKey As String
        Get
            Return _ProtectionFrequencyKey
        End Get
        Set(value As String)
            If _ProtectionFrequencyKey = value Then Return
            _ProtectionFrequencyKey = value
            RaisePropertyChanged("ProtectionFrequencyKey")
        End Set
    End Property


    Private _Manufacturer As String = ""
    Public Property Manufacturer As String
        Get
            Return _Manufacturer
        End Get
        Set(value As String)
            If _Manufacturer = value Then Return
            _Manufacturer = value
            RaisePropertyChanged("Manufacturer")
        End Set
    End Property

    Private _ManufacturerUrl As String = ""
    Public Property ManufacturerUrl As String
        Get
            Return _ManufacturerUrl
        End Get
        Set(value As String)
            If _ManufacturerUrl = value Then Return
            _ManufacturerUrl = value
            RaisePropertyChanged("ManufacturerUrl")
        End Set
    End Property


    ''' <summary>
    ''' Splits the existing tags on commas, replaces semicolons with hyphens and drops empty
    ''' entries. It then uses dictionary keys to discard duplicates (case-sensitive) and adds value
    ''' if absent. For example, Tags "a;x,b" with AddTag("b") gives the tags a-x and b, each written
    ''' with a trailing comma.
    ''' </summary>
    Public Sub AddTag(value As String)
        Dim lst As New Dictionary(Of String, Object)
        For Each item In Tags.Split(CChar(",")) 'Load List to avoid Double
            item = item.Replace(";", "-")
            If String.IsNullOrEmpty(item) Then Continue For
            If lst.ContainsKey(item) = False Then lst.Add(item, Nothing)
        Next
        ' Unlike the existing tags, value is added without its semicolons replaced.
        If lst.ContainsKey(value) = False Then lst.Add(value, Nothing)

        Dim result As String = ""
        For Each item In lst.Keys
            result &= item & ","
        Next
        Me.Tags = result
    End Sub

    ''' <summary>
    ''' Builds a string of each non-null frequency followed by ";", with the text returned by
    ''' DecimalPoint replaced by a dot. It hashes that string with MD5 and stores the 32 lowercase
    ''' hex digits. Item order changes the hash, and an empty collection hashes the empty string.
    ''' </summary>
    Public Sub CalcHashId()
        Dim s As String = ""
        For Each item In FrequencyItemsInstance
            If item Is Nothing Then Continue For
            s &= item.Frequency.ToString.Replace(DecimalPoint(), ".") & ";"
        Next
        Using md5Hash = System.Security.Cryptography.MD5.Create()
            ' ASCII encoding suffices because the string holds only formatted numbers and
            ' separators.
            Dim data = md5Hash.ComputeHash(System.Text.Encoding.ASCII.GetBytes(s))
            s = ""
            For i As Integer = 0 To data.Length - 1
                s &= data(i).ToString("x2")
            Next
        End Using
        UniqueHash = s
    End Sub

    Public Sub CalcRange()
        Dim min As Double
        Dim max As Double
        Dim delta As Double
        ' After the call, min, max and delta hold the range that FrequencyHelper reports for the
        ' current items.
        FrequencyHelper.GetFreqencyRange(FrequencyItems, min, max, delta)
        Me.FrequencyMinimum = min
        Me.FrequencyMaximum = max

        Dim minValue As String = HzToKhzMhz(CSng(min), False)
        Dim maxValue As String = HzToKhzMhz(CSng(max), False)
        ' With a delta of zero or less only the minimum is shown, otherwise the text is "min -
        ' max". Both values are formatted as Single by HzToKhzMhz.
        If delta <= 0 Then
            FrequencyRangeString = minValue
        Else
            FrequencyRangeString = minValue & " - " & maxValue
        End If

    End Sub
    ''' <summary>
    ''' Refreshing the timestamp while the worker is busy lengthens its current wait instead of
    ''' starting a second run. UpdateSelectionToItems gives newly added items the current selection
    ''' flag.
    ''' </summary>
    Private Sub _FrequencyItems_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _FrequencyItems.CollectionChanged
        _CalcRangeDate = Date.Now
        If BWCalcRange.IsBusy = False Then BWCalcRange.RunWorkerAsync()
        UpdateSelectionToItems()

        ' Reset carries no OldItems, so every hooked item is detached and the current ones hooked.
        If e.Action = Specialized.NotifyCollectionChangedAction.Reset Then HookItems()
        If e.OldItems Is Nothing = False Then
            For Each _Item In e.OldItems
                Dim item = CType(_Item, FrequencyInterfaceLibrary.FrequencySet)
                RemoveHandler item.PropertyChanged, AddressOf FrequencyItem_PropertyChanged
                _HookedItems.Remove(item)
            Next
        End If
        ' Added items are attached so that later Frequency edits trigger recalculation.
        If e.NewItems Is Nothing = False Then
            For Each _Item In e.NewItems
                Dim item = CType(_Item, FrequencyInterfaceLibrary.FrequencySet)
                AddHandler item.PropertyChanged, AddressOf FrequencyItem_PropertyChanged
                _HookedItems.Add(item)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Only Frequency changes matter here, and _CalcRangeDate is not refreshed. The worker
    ''' therefore waits only until 100 ms after the last collection change, which may already have
    ''' passed.
    ''' </summary>
    Private Sub FrequencyItem_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Frequency"
                If BWCalcRange.IsBusy = False Then BWCalcRange.RunWorkerAsync()
        End Select
    End Sub
    ''' <summary>
    ''' Polls every 10 ms until more than 100 ms have passed since _CalcRangeDate, so a burst of
    ''' changes yields one recalculation.
    ''' </summary>
    Private Sub BWCalcRange_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWCalcRange.DoWork
        Do Until Date.Now.Subtract(_CalcRangeDate).TotalMilliseconds > 100
            System.Threading.Thread.Sleep(10)
        Loop
    End Sub
    ''' <summary>
    ''' RunWorkerCompleted is raised on the synchronization context captured when the worker
    ''' started, so these property updates reach bindings on that thread. The range is calculated
    ''' before the hash.
    ''' </summary>
    Private Sub BWCalcRange_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWCalcRange.RunWorkerCompleted
        CalcRange()
        CalcHashId()
    End Sub
    ''' <summary>
    ''' Lowercases both sides and searches for a substring, so with Tags "Radio,TV," the values "tv"
    ''' and "adi" both return True. A leading ";" in value matches only the first tag.
    ''' </summary>
    Public Function ContainsTag(value As String) As Boolean
        Return (";" & Tags.ToLower & ";").Contains(value.ToLower)
    End Function
End Class
