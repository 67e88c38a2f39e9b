' Implements a horizontal zoom strip. Dragging changes the widths of columns cd1 and cd3, and
' these widths become LeftPercent and RightPercent. The percentages pick a sub-range of the
' frequency span of FrequencyItems, and the matching items are copied into FrequencyItemsFiltered.
' Each change restarts a 500 ms DispatcherTimer, whether it is a drag, a splitter resize, a
' collection change or a new FrequencyItems. Filtering therefore runs once after changes stop, and
' FrequenciesChanged is raised after it. Move and release are handled on the topmost ancestor, so
' a drag keeps working when the pointer leaves the strip.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports FrequencyInterfaceLibrary
Imports FrequencyInterfaceLibrary.Helper.FrequencyHelper

Class ucZoomHorizontal
    Private ptStart As Point
    Private El As FrameworkElement
    ''' <summary>
    ''' The constructor creates this timer. CalcFrequencyItems uses it, so FrequencyItems must not
    ''' be set before construction finishes.
    ''' </summary>
    Private WithEvents TmrUpdate As Windows.Threading.DispatcherTimer
    Private _Active As Boolean = False

    ''' <summary>
    ''' Both values run from 0 to 100. A value of 0 and 100 means no zoom.
    ''' </summary>
    Public Property LeftPercent As Double = 0
    Public Property RightPercent As Double = 100

    Event FrequenciesChanged()


    Private WithEvents _FrequencyItems As ObservableCollection(Of FrequencySet)
    Public Property FrequencyItems As ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencyItems
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If _FrequencyItems Is value Then Return
            _FrequencyItems = value
            CalcFrequencyItems()
        End Set
    End Property


    Private _FrequencyItemsFiltered As ObservableCollection(Of FrequencySet)
    Public Property FrequencyItemsFiltered As ObservableCollection(Of FrequencySet)
        Get
            ' Created lazily, so the Tick handler can always clear and refill it.
            If _FrequencyItemsFiltered Is Nothing Then _FrequencyItemsFiltered = New ObservableCollection(Of FrequencySet)
            Return _FrequencyItemsFiltered
        End Get
        Set(value As ObservableCollection(Of FrequencySet))
            If _FrequencyItemsFiltered Is value Then Return
            _FrequencyItemsFiltered = value
        End Set
    End Property

    Private Sub CalcFrequencyItems()
        ' Stopping before starting resets the interval. Drag events every 20 ms therefore produce
        ' one Tick, 500 ms after the last event.
        TmrUpdate.Stop()
        TmrUpdate.Start()
    End Sub

    Private Sub Grid_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Positions are taken relative to El, the root ancestor, here and in Move1, so their
        ' difference is a pixel offset.
        ptStart = e.GetPosition(El)
        _Active = True
    End Sub

    Private Sub Grid_MouseMove(sender As Object, e As MouseEventArgs)
        If _Active Then
            If e.LeftButton = MouseButtonState.Pressed Then
                Dim p As Point = e.GetPosition(El)
                Call Move1(p)
            End If
        End If
    End Sub

    Private Sub Grid_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If _Active Then
            Dim p As Point = e.GetPosition(El)
            Call Move1(p)
            _Active = False
        End If
    End Sub


    Private Sub Move1(ptNew As Point)
        ' Moving right grows cd1 and shrinks cd3 by the same amount, so the middle column keeps
        ' its width. For example, with ActualWidth 400, cd1 50, cd3 100 and a move of +30, ln1 is
        ' 80 and ln3 is 70. Both pass the limits, so the move is applied.
        Dim xMove As Double = ptNew.X - ptStart.X
        Dim ln1 As Double = cd1.Width.Value + xMove
        Dim ln3 As Double = cd3.Width.Value - xMove

        Dim ok As Boolean = True

        If ln1 < 12 Then ok = False
        If ln1 > ActualWidth - 24 Then ok = False

        If ln3 < 0 Then ok = False
        If ln3 > ActualWidth - 24 Then ok = False

        If ok Then
            cd1.Width = New GridLength(ln1, GridUnitType.Pixel)
            cd3.Width = New GridLength(ln3, GridUnitType.Pixel)
            ' ptStart advances only on an accepted move. After a rejected step, the offset is
            ' measured from the last accepted point.
            ptStart = ptNew
            UpdateLeftRightPercent()
        End If
    End Sub

    Private Sub UpdateLeftRightPercent()
        Dim pDefault As Double = ActualWidth - 12
        ' For example, ActualWidth 412 gives pDefault 400. Then cd1 at 112 gives LeftPercent 25,
        ' and cd3 at 100 gives RightPercent 75.
        LeftPercent = 100 / pDefault * (cd1.Width.Value - 12)
        RightPercent = 100 - (100 / pDefault * (cd3.Width.Value - 0))

        If LeftPercent < 1 Then LeftPercent = 0
        If RightPercent > 99 Then RightPercent = 100
        CalcFrequencyItems()
    End Sub


    Private Sub ucZoomHoricontal_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Old handlers are removed first, so a second Loaded does not attach them twice.
        If El IsNot Nothing Then
            RemoveHandler El.MouseMove, AddressOf Grid_MouseMove
            RemoveHandler El.MouseLeftButtonUp, AddressOf Grid_MouseLeftButtonUp
        End If

        El = Me

        Call GetParent(El)

        AddHandler El.MouseMove, AddressOf Grid_MouseMove
        AddHandler El.MouseLeftButtonUp, AddressOf Grid_MouseLeftButtonUp

    End Sub

    Private Sub ucZoomHoricontal_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If El IsNot Nothing Then
            RemoveHandler El.MouseMove, AddressOf Grid_MouseMove
            RemoveHandler El.MouseLeftButtonUp, AddressOf Grid_MouseLeftButtonUp
        End If
    End Sub

    Private Sub GetParent(ByRef El As FrameworkElement)
        ' Replaces El with each Parent in turn until Parent is Nothing, which leaves the root
        ' element.
        Dim x = El.Parent
        If Not x Is Nothing Then
            El = x
            Call GetParent(El)
        End If
    End Sub


    Public Sub New()
        InitializeComponent()
        TmrUpdate = New Windows.Threading.DispatcherTimer
        TmrUpdate.Interval = TimeSpan.FromMilliseconds(500)

    End Sub

    Private Sub _FrequencyItems_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _FrequencyItems.CollectionChanged
        CalcFrequencyItems()
    End Sub

    Private Sub GridSplitter2_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles GridSplitter2.SizeChanged

        UpdateLeftRightPercent()

        CalcFrequencyItems()

    End Sub

    Private Sub TmrUpdate_Tick(sender As Object, e As EventArgs) Handles TmrUpdate.Tick
        TmrUpdate.Stop()

        ' With no items, the zoom is reset to the full range and the columns to Auto width.
        If FrequencyItems Is Nothing OrElse FrequencyItems.Count = 0 Then
            LeftPercent = 0
            RightPercent = 100
            cd1.Width = New GridLength(0, GridUnitType.Auto)
            cd3.Width = New GridLength(0, GridUnitType.Auto)
        End If


        Dim fmin As Double
        Dim fMax As Double
        Dim fCenter As Double
        Call GetFreqencyRange(FrequencyItems, fmin, fMax, fCenter)

        Dim fDelta As Double = fMax - fmin

        Dim fMinNew As Double = fmin
        Dim fMaxNew As Double = fMax


        If fDelta > 0 Then
            ' For example, fmin 1000, fMax 5000, LeftPercent 25 and RightPercent 75 give a window
            ' from 2000 to 4000. With a zero span, the full range is kept.
            fMinNew = (fDelta / 100 * LeftPercent) + fmin
            fMaxNew = (fDelta / 100 * RightPercent) + fmin
        End If

        ' pStep is 5% of the width, so 20 pixels at width 400. If the window is narrower than 5
        ' percent, cd1 shrinks by one step. If cd1 is already at 1 pixel or less, cd3 widens
        ' instead.
        Dim pStep = Me.ActualWidth / 100 * 5

        If LeftPercent > RightPercent - 5 Then
            If cd1.Width.Value - 1 > 0 Then
                cd1.Width = New GridLength(cd1.Width.Value - pStep, GridUnitType.Pixel)
            Else
                cd3.Width = New GridLength(cd3.Width.Value + pStep, GridUnitType.Pixel)
            End If
        End If


        ' Each item's IsSelected is cleared before it is removed, so nothing hidden stays
        ' selected.
        Do While FrequencyItemsFiltered.Count > 0
            FrequencyItemsFiltered(0).IsSelected = False
            FrequencyItemsFiltered.RemoveAt(0)
        Loop

        If FrequencyItems IsNot Nothing Then
            For i = 0 To FrequencyItems.Count - 1
                ' Both bounds are inclusive. Contains keeps an item that appears twice in
                ' FrequencyItems from being added twice.
                If FrequencyItems(i).Frequency >= fMinNew AndAlso FrequencyItems(i).Frequency <= fMaxNew Then
                    If FrequencyItemsFiltered.Contains(FrequencyItems(i)) = False Then
                        FrequencyItemsFiltered.Add(FrequencyItems(i))
                    End If
                End If
            Next
        End If

        ' Raised after every rebuild, including one that leaves the filtered list empty.
        RaiseEvent FrequenciesChanged()
    End Sub
End Class
