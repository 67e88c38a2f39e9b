' Builds a WPF tree of frequency groups that loads each group's rows only when the group is first
' opened, plus small helper types: change-notifying view models, an inclusive frequency range
' matcher and an observable collection that can raise a delayed reset. UpdateTree pairs each label
' in LOriginal with the collection at the same index in LResult. It stores that collection in the
' node's Tag and adds a progress bar as a placeholder child. tv_Expanded later swaps the
' placeholder for sorted item rows. A group with no items but a parseable label gets one
' synthesized entry, announced through UnknownFrequencyToAdd before it is added.
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Public Class ucTreeview
    Inherits UserControl

#Region "Memberships"

    Public LoadNeeded As Boolean = True

    ''' <summary>
    ''' Raised once for each synthesized entry, before the entry is added to its group's collection,
    ''' so handlers see the collection without it.
    ''' </summary>
    Public Event UnknownFrequencyToAdd(sender As Object, Item As SimpleDataViewModel)

    Public UnKnownSolratixTitle As String = "Unknown (SOLRATIX)"
    Public UnKnownSolratixDescription As String = "SOLRATIX Measurement"

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Rebuilds all top-level nodes. LResult needs at least as many entries as LOriginal, because
    ''' both are read by the same index.
    ''' </summary>
    Public Sub UpdateTree(LOriginal As List(Of String), LResult As List(Of ObservableCollection(Of SimpleDataViewModel)))
        ' Detaches the old nodes' handlers before clearing them, so discarded nodes keep no
        ' delegate pointing back at this control.
        For Each tv As TreeViewItem In tvItemMain.Items
            RemoveHandler tv.Expanded, AddressOf tv_Expanded
        Next
        tvItemMain.Items.Clear()
        For Index As Integer = 0 To LOriginal.Count - 1
            Dim CurrentItem As String = LOriginal(Index)
            Dim itm As ObservableCollection(Of SimpleDataViewModel) = LResult(Index)
            Dim tvItemFrequency As New TreeViewItem()
            tvItemFrequency.IsExpanded = False
            tvItemFrequency.Tag = itm
            AddHandler tvItemFrequency.Expanded, AddressOf tv_Expanded
            ' Counted before any synthesized entry is added, so the badge shows 0 and the
            ' empty-group colour even when such an entry was just created.
            Dim Count As Integer = 0
            For Each dItem In itm
                Count += 1
            Next
            If Count = 0 Then
                Dim f As String = CurrentItem
                ' Only the text before the first "(" is parsed. For example, "100 kHz (x)" becomes
                ' "100 kHz ".
                If f.Contains("(") Then
                    f = f.Substring(0, f.IndexOf("("))
                End If
                Dim FreqHz As Double = TB.Math.modMath.kHzMhzToHz(f)
                ' A zero or negative parse result adds nothing, and the group stays empty.
                If FreqHz > 0 Then
                    Dim dItem As New SimpleDataViewModel
                    Dim fwi As New FrequencyInterfaceLibrary.FrequencySet
                    fwi.Frequency = FreqHz
                    dItem.FrequencyItems.Add(fwi)
                    dItem.CalcRange()
                    dItem.Title = UnKnownSolratixTitle
                    dItem.Description = UnKnownSolratixDescription
                    ' A MatchDelta of 0 makes the entry sort ahead of any positive deltas when the
                    ' node is expanded.
                    dItem.MatchDelta = 0
                    dItem.Manufacturer = "[SOLRATIX]"
                    RaiseEvent UnknownFrequencyToAdd(Me, dItem)
                    itm.Add(dItem)
                End If
            End If

            ' The placeholder gives the node a child so it shows an expander. tv_Expanded treats
            ' its presence as meaning "not filled yet".
            Dim pb As New ProgressBar
            pb.IsIndeterminate = True
            pb.Width = 80
            tvItemFrequency.Items.Add(pb)
            Dim spNavigation As New StackPanel
            spNavigation.Orientation = Orientation.Horizontal
            Dim imgNavigation As New Image()
            RenderOptions.SetBitmapScalingMode(imgNavigation, Media.BitmapScalingMode.HighQuality)
            imgNavigation.Width = 16
            imgNavigation.Height = 16
            imgNavigation.Source = New BitmapImage(MAINInterface.TB.Web.WPF.modWeb.GetNavigationUri("Images/Sinus.png"))
            spNavigation.Children.Add(imgNavigation)
            Dim txtNavigation As New TextBlock()
            txtNavigation.Text = CurrentItem
            txtNavigation.Margin = New Thickness(2, 0, 2, 0)
            spNavigation.Children.Add(txtNavigation)
            Dim txtPoints As New TextBlock()
            txtPoints.Text = Count.ToString
            txtPoints.Foreground = Brushes.White
            txtPoints.HorizontalAlignment = Windows.HorizontalAlignment.Center
            txtPoints.FontSize = 9
            txtPoints.VerticalAlignment = Windows.VerticalAlignment.Center
            Dim br As New Border
            br.MinWidth = 35
            br.Margin = New Thickness(12, 0, 0, 0)
            ' The badge background tells groups that had items apart from empty ones.
            If Count > 0 Then
                br.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 50, 50, 128))
            Else
                br.Background = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 60, 60, 60))
            End If
            br.CornerRadius = New Windows.CornerRadius(3)
            br.Child = txtPoints
            spNavigation.Children.Add(br)
            tvItemFrequency.Header = spNavigation
            tvItemMain.Items.Add(tvItemFrequency)
        Next
    End Sub

    ''' <summary>
    ''' Fills a group node on its first expansion. e.Source is the node that was actually expanded,
    ''' and its Tag must hold the collection stored by UpdateTree.
    ''' </summary>
    Private Sub tv_Expanded(sender As Object, e As RoutedEventArgs)
        If e.Source Is Nothing Then Exit Sub
        Dim tv As TreeViewItem = DirectCast(e.Source, TreeViewItem)
        Dim itm = CType(tv.Tag, ObservableCollection(Of SimpleDataViewModel))
        If itm Is Nothing Then Exit Sub
        ' The fill is queued on the dispatcher, so it runs after the current expansion event has
        ' finished.
        Dispatcher.BeginInvoke(
            Sub()
                Me.Cursor = Cursors.Wait
                ' The progress bar exists only until the first fill. Later expansions change
                ' nothing, so items added to the collection afterwards do not appear until
                ' UpdateTree runs again.
                If tv.Items.Cast(Of Object).Where(Function(obj) TypeOf obj Is ProgressBar).FirstOrDefault IsNot Nothing Then
                    tv.Items.Clear()
                    ' The second Order By decides the order, and the stable sort keeps title order
                    ' among equal deltas. For example, deltas 0,0 with titles "B","A" come out as
                    ' "A","B". Only a new local collection is sorted; the one in Tag keeps its
                    ' order.
                    itm = New ObservableCollection(Of SimpleDataViewModel)(From dItem In itm Order By dItem.Title Order By dItem.MatchDelta)
                    For Each dItem In itm
                        Dim itmTv As New ImageTreeViewItem(dItem)
                        tv.Items.Add(itmTv)
                    Next
                End If
                Me.Cursor = Nothing
            End Sub
        )
    End Sub

End Class

''' <summary>
''' A tag caption with a selection flag. Each setter raises PropertyChanged only when the value
''' really changes.
''' </summary>
Public Class TagInfoViewModel
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub

    Private _Caption As String = ""
    Private _IsSelected As Boolean = False

    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            If _Caption <> value Then
                _Caption = value
                RaisePropertyChanged("Caption")
            End If
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            If Not _IsSelected = value Then
                _IsSelected = value
                RaisePropertyChanged("IsSelected")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Joins the captions with a ";" after each one, e.g. "A;B;" (an empty list gives ""). The
    ''' result is written as Database/Info/TagList into db.cfg under the document path. Any
    ''' exception is swallowed, so a failed save gives no sign to the caller.
    ''' </summary>
    Public Shared Sub SaveTagList(TagList As ObservableCollection(Of TagInfoViewModel))
        Try
            Dim sb As New StringBuilder
            For Each Tag In TagList
                sb.Append(Tag.Caption & ";")
            Next
            ' The directory is created before writing, so a first save works even when the folder
            ' does not exist yet.
            Dim fi As New IO.FileInfo(IO.Path.Combine(TB.SystemMain.modSystem.DocumentPath(), "db.cfg"))
            Dim Xml As New clsXmlBuilder
            Dim FileContent As String = ""
            TB.FileSystem.modFileSystem.CreateDirectories(fi.Directory)
            Xml.Modify(fi.FullName, "Database", "Info", "TagList", sb.ToString)
        Catch ex As Exception

        End Try
    End Sub

End Class

''' <summary>
''' Holds UI state flags and a total item count for binding. Each setter notifies only when the
''' value actually differs.
''' </summary>
Public Class DataModel
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Event PropertyChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub

    Private _TotalItemCount As Integer = 0
    Private _LateBindingUpdate As Boolean = False
    Private _EditModeActive As Boolean = False
    Private _FrequencyMatchVisible As Boolean = False
    Private _DetailViewActive As Boolean = False

    Public Property TotalItemCount As Integer
        Get
            Return _TotalItemCount
        End Get
        Set(value As Integer)
            If Not _TotalItemCount = value Then
                _TotalItemCount = value
                RaisePropertyChanged("TotalItemCount")
            End If
        End Set
    End Property

    Public Property LateBindingUpdate As Boolean
        Get
            Return _LateBindingUpdate
        End Get
        Set(value As Boolean)
            If Not _LateBindingUpdate = value Then
                _LateBindingUpdate = value
                RaisePropertyChanged("LateBindingUpdate")
            End If
        End Set
    End Property

    Public Property EditModeActive As Boolean
        Get
            Return _EditModeActive
        End Get
        Set(value As Boolean)
            If Not _EditModeActive = value Then
                _EditModeActive = value
                RaisePropertyChanged("EditModeActive")
            End If
        End Set
    End Property

    Public Property FrequencyMatchVisible As Boolean
        Get
            Return _FrequencyMatchVisible
        End Get
        Set(value As Boolean)
            If Not _FrequencyMatchVisible = value Then
                _FrequencyMatchVisible = value
                RaisePropertyChanged("FrequencyMatchVisible")
            End If
        End Set
    End Property

    Public Property DetailViewActive As Boolean
        Get
            Return _DetailViewActive
        End Get
        Set(value As Boolean)
            If Not _DetailViewActive = value Then
                _DetailViewActive = value
                RaisePropertyChanged("DetailViewActive")
            End If
        End Set
    End Property

End Class

''' <summary>
''' One closed frequency interval.
''' </summary>
Public Class FrequencyRangeHelperItem

    Public Min As Double
    Public Max As Double

    ''' <summary>
    ''' Both ends are inclusive: with Min 10 and Max 20, both 10 and 20 match. If Min is greater
    ''' than Max, nothing matches.
    ''' </summary>
    Public Function Match(Frequency As Double) As Boolean
        Return Frequency >= Min And Frequency <= Max
    End Function

End Class

''' <summary>
''' Keeps a list of intervals and reports whether a frequency falls inside any of them. Overlapping
''' intervals are allowed.
''' </summary>
Public Class FrequencyRangeHelper

    Private LFRange As New List(Of FrequencyRangeHelperItem)

    Public Sub Add(FreqMin As Double, FreqMax As Double)
        LFRange.Add(New FrequencyRangeHelperItem With {.Min = FreqMin, .Max = FreqMax})
    End Sub

    ''' <summary>
    ''' Stops at the first interval that contains the frequency. An empty list always returns False.
    ''' </summary>
    Public Function Match(Frequency As Double) As Boolean
        Dim Result As Boolean = False
        For Each itm In LFRange
            If itm.Match(Frequency) Then
                Result = True
                Exit For
            End If
        Next
        Return Result
    End Function

End Class

''' <summary>
''' An observable collection that can tell bound views to reread all of its contents, either at once
''' or after a short delay.
''' </summary>
Public Class ResettableObservableCollection(Of T)
    Inherits System.Collections.ObjectModel.ObservableCollection(Of T)

    ''' <summary>
    ''' Delays Reset so that calls made before the interval runs out lead to one notification.
    ''' </summary>
    Private WithEvents TmrRaiseReset As System.Windows.Threading.DispatcherTimer

    Protected Overrides Sub OnCollectionChanged(e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        MyBase.OnCollectionChanged(e)
    End Sub

    Public Sub Reset()
        TmrRaiseReset.Start()
    End Sub

    ''' <summary>
    ''' A Reset action makes listeners drop their view of the items and reread the whole collection.
    ''' </summary>
    Public Sub ResetNow()
        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
    End Sub

    ''' <summary>
    ''' DispatcherTimer attaches to the dispatcher of the constructing thread, so the collection
    ''' should be created on the UI thread that will tick it.
    ''' </summary>
    Public Sub New()
        TmrRaiseReset = New System.Windows.Threading.DispatcherTimer
        TmrRaiseReset.Interval = TimeSpan.FromMilliseconds(50)
    End Sub

    Public Sub New(Items As IEnumerable(Of T))
        MyBase.New(Items)
        TmrRaiseReset = New System.Windows.Threading.DispatcherTimer
        TmrRaiseReset.Interval = TimeSpan.FromMilliseconds(50)
    End Sub

    Public Sub New(Items As List(Of T))
        MyBase.New(Items)
        TmrRaiseReset = New System.Windows.Threading.DispatcherTimer
        TmrRaiseReset.Interval = TimeSpan.FromMilliseconds(50)
    End Sub

    ''' <summary>
    ''' Stops the timer before raising, so a burst of Reset calls ends in exactly one notification
    ''' until Reset is called again.
    ''' </summary>
    Private Sub TmrRaiseChanged_Tick(sender As Object, e As EventArgs) Handles TmrRaiseReset.Tick
        TmrRaiseReset.Stop()
        ResetNow()
    End Sub

End Class
