' Implements a WPF selector that shows a vertical stack of SelectBoxItem rows and scrolls it so
' the selected row sits in the control's middle row. The selection changes through the list
' methods, through SelectedIndex, or by holding the mouse on the up and down areas, where a
' DispatcherTimer repeats one step per ClickInterval. Each move sets the first key frame of a
' storyboard to a new top margin for the stack and starts it. Each change of _selectedItem is
' followed by SelectionChanged. Resizing snaps the height to an odd number of rows so that a
' middle row exists.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

Namespace OUTPUT___MainGUI.Controls

    Public Class SelectBox

        ''' <summary>
        ''' Raised with the control, the selected index, and the selected item's strong name and
        ''' title, or with empty strings when the list is empty.
        ''' </summary>
        Public Event SelectionChanged As SelectionChangedDelegate

        ''' <summary>
        ''' Both storyboards are loaded from the control's resources in the constructor. Every move
        ''' casts their first child to ThicknessAnimationUsingKeyFrames and that child's first key
        ''' frame to EasingThicknessKeyFrame, so the resources must have that shape.
        ''' </summary>
        Private moveUpStoryboard As Storyboard = Nothing
        Private moveDownStoryboard As Storyboard = Nothing

        Private _itemHeight As Double = 40

        Private upTimer As New DispatcherTimer()
        ''' <summary>
        ''' True while the up animation runs. Either moving flag makes both timer ticks exit, so a
        ''' new step never starts over a running animation.
        ''' </summary>
        Private _isUpMoving As Boolean = False

        Private downTimer As New DispatcherTimer()
        Private _isDownMoving As Boolean = False

        Private _clickInterval As TimeSpan = TimeSpan.FromMilliseconds(200)

        ''' <summary>
        ''' Index of the selected child of ItemStack, or -1 when nothing is selected.
        ''' </summary>
        Private _selectedItem As Integer = -1

        Private _refreshPosition As Boolean = False

        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            moveUpStoryboard = TryCast(FindResource("MoveUpStack"), Storyboard)
            moveDownStoryboard = TryCast(FindResource("MoveDownStack"), Storyboard)

            AddHandler moveUpStoryboard.Completed, AddressOf moveUpStoryboard_Completed
            AddHandler moveDownStoryboard.Completed, AddressOf moveDownStoryboard_Completed

            AddHandler downTimer.Tick, AddressOf downTimer_Tick
            AddHandler upTimer.Tick, AddressOf upTimer_Tick

            ' The storyboards and timers share ClickInterval, and the key frame ends 10 ms
            ' earlier. Each animation therefore completes and clears its moving flag before the
            ' next timer tick fires.
            moveUpStoryboard.Duration = ClickInterval
            moveDownStoryboard.Duration = ClickInterval
            downTimer.Interval = ClickInterval
            upTimer.Interval = ClickInterval

            CType(CType(Me.moveUpStoryboard.Children(0), ThicknessAnimationUsingKeyFrames).KeyFrames(0), EasingThicknessKeyFrame).KeyTime = KeyTime.FromTimeSpan(ClickInterval.Subtract(TimeSpan.FromMilliseconds(10)))
            CType(CType(Me.moveDownStoryboard.Children(0), ThicknessAnimationUsingKeyFrames).KeyFrames(0), EasingThicknessKeyFrame).KeyTime = KeyTime.FromTimeSpan(ClickInterval.Subtract(TimeSpan.FromMilliseconds(10)))

            CType(Me.moveUpStoryboard.Children(0), ThicknessAnimationUsingKeyFrames).Duration = ClickInterval.Subtract(TimeSpan.FromMilliseconds(10))
            CType(Me.moveDownStoryboard.Children(0), ThicknessAnimationUsingKeyFrames).Duration = ClickInterval.Subtract(TimeSpan.FromMilliseconds(10))
        End Sub


        Public Property ItemHeight As Double
            Get
                Return _itemHeight
            End Get
            Set(value As Double)
                _itemHeight = value

                rctHighlight.Height = value

                rctShadowDown.Margin = New Thickness(0, value / 2, 0, 0)
                rctShadowUp.Margin = New Thickness(0, 0, 0, value / 2)

                For Each SBI As FrameworkElement In Me.ItemStack.Children
                    SBI.Height = value
                Next

                ' Re-runs the height snapping so the control stays a whole, odd number of the new
                ' rows and the stack is re-centred.
                UserControl_SizeChanged(Me, Nothing)
            End Set
        End Property

#Region "Item List Functionality"
        ''' <summary>
        ''' Returns the index that Children.Add gave the new item. The first item added becomes
        ''' selected and raises SelectionChanged; later items leave the selection unchanged.
        ''' </summary>
        Public Function AddItem(ByVal title As String, ByVal strongName As String) As Integer

            Dim ret As Integer = 0

            'Create a new item and defines its position in the stack
            Dim newItem As New SelectBoxItem(title, strongName)
            newItem.Height = ItemHeight
            ' A NaN width means automatic sizing, so layout decides the item's width.
            newItem.Width = Double.NaN

            ret = Me.ItemStack.Children.Add(newItem)

            If Me.ItemStack.Children.Count = 1 Then
                'Select the first item after insert
                _selectedItem = 0

                SelectActiveIndex()
                OnSelectionChanged()
            End If

            Return ret
        End Function
        ''' <summary>
        ''' Keeps _selectedItem on a valid item after removal and returns False for an index past
        ''' the last item. Example: with three items and index 2 selected, removing 2 moves the
        ''' selection to 1. With index 3 selected, removing 1 shifts the selection to 2, so the same
        ''' item stays selected.
        ''' </summary>
        Public Function RemoveItem(ByVal index As Integer) As Boolean
            'Check boundaries of the index
            If index > Me.ItemStack.Children.Count - 1 Then Return False

            If _selectedItem = index Then
                'The item is currently selected
                'If the item is the last in the list the selectedItem would be out of bounds after removing it
                If _selectedItem = Me.ItemStack.Children.Count - 1 Then
                    _selectedItem -= 1
                End If

                'Check if the selection is -1; i.e. there are no items after removing the current item 
                'If it is not -1 then select the current selecteditem new formatting
                If Not _selectedItem = -1 Then
                    ' Repositioning can come before RemoveAt because the target margin depends
                    ' only on the index. When the removed item was not last, the next item slides
                    ' into the selected slot.
                    SelectActiveIndex()
                End If

                'Remove the item 
                Me.ItemStack.Children.RemoveAt(index)

                ' Raised after the removal, so the event reports the item now at the selection, or
                ' empty strings if the list became empty.
                OnSelectionChanged()
                Return True
            Else
                'The item is not currently selected
                Me.ItemStack.Children.RemoveAt(index)
                ' Removing an item below the selection does not shift it, so only earlier removals
                ' need a decrement and a re-centre.
                If index < _selectedItem Then
                    _selectedItem -= 1
                    SelectActiveIndex()
                End If
                Return True
            End If
        End Function
        ''' <summary>
        ''' Only the first item whose StrongName matches exactly is removed; later duplicates stay.
        ''' </summary>
        Public Function RemoveItem(ByVal strongName As String) As Boolean
            'Loop through the stackpanel until the strongname of the item is found
            Dim item As SelectBoxItem = Nothing
            For Each SBI As SelectBoxItem In Me.ItemStack.Children
                If SBI.StrongName = strongName Then
                    item = SBI
                    Exit For
                End If
            Next
            If item Is Nothing Then Return False

            ' Delegates to the index overload so its selection bookkeeping applies.
            Return RemoveItem(Me.ItemStack.Children.IndexOf(item))
        End Function

        ReadOnly Property ItemCount As Integer
            Get
                Return Me.ItemStack.Children.Count
            End Get
        End Property
        Public Sub Clear()
            'Remove all items
            Me.ItemStack.Children.Clear()

            'The selection should be in a state of no selection
            _selectedItem = -1

            ' With index -1 the stack is moved below the middle row, and listeners then receive -1
            ' and empty strings.
            SelectActiveIndex()
            OnSelectionChanged()
        End Sub
#End Region

#Region "Navigation/Selection Functionality"

        ''' <summary>
        ''' Performs one upward step. It exits at the top item or while either animation runs;
        ''' otherwise it decrements the selection, sets the target margin and animates.
        ''' </summary>
        Private Sub upTimer_Tick(sender As Object, e As EventArgs)
            If _selectedItem = 0 OrElse _isDownMoving OrElse _isUpMoving Then Exit Sub

            Dim keyFrame As EasingThicknessKeyFrame = CType(CType(Me.moveUpStoryboard.Children(0), ThicknessAnimationUsingKeyFrames).KeyFrames(0), EasingThicknessKeyFrame)

            _selectedItem -= 1

            ' With ActualHeight 200 and ItemHeight 40 there are 5 rows, and Fix(2.5) = 2 puts the
            ' middle row at 80. Selecting index 3 gives 80 - 120 = -40, which places item 3 at y
            ' 80.
            keyFrame.Value = New Thickness(0, CInt(Fix((Me.ActualHeight / ItemHeight) / 2)) * ItemHeight - (ItemHeight * _selectedItem), 0, 0)
            ' Cleared by moveUpStoryboard_Completed; until then every tick exits early.
            _isUpMoving = True

            moveUpStoryboard.Begin()

            OnSelectionChanged()

        End Sub
        ''' <summary>
        ''' Also runs after SelectActiveIndex, which starts this same storyboard.
        ''' </summary>
        Private Sub moveUpStoryboard_Completed(sender As Object, e As EventArgs)
            _isUpMoving = False

            'If _refreshPosition = True then the selected item changed while the animation is ongoing
            If _refreshPosition Then
                SelectActiveIndex()
                _refreshPosition = False
            End If
        End Sub
        ''' <summary>
        ''' Leaving the area or releasing the button ends the repeat.
        ''' </summary>
        Private Sub rctUp_MouseLeave(sender As Object, e As Input.MouseEventArgs)
            upTimer.Stop()
        End Sub
        Private Sub rctUp_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
            upTimer.Stop()
        End Sub
        ''' <summary>
        ''' Ignores presses when nothing is selected and stops the opposite timer so only one
        ''' direction repeats. It ticks once immediately, so a single click moves one row without
        ''' waiting for the interval.
        ''' </summary>
        Private Sub rctUp_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
            If _selectedItem = -1 Then Exit Sub

            downTimer.Stop()
            upTimer.Start()

            upTimer_Tick(Me, Nothing)
        End Sub

        ''' <summary>
        ''' Mirrors upTimer_Tick for moving toward the last item, which is index Count - 1.
        ''' </summary>
        Private Sub downTimer_Tick(sender As Object, e As EventArgs)
            If _selectedItem = Me.ItemStack.Children.Count - 1 OrElse _isDownMoving OrElse _isUpMoving Then Exit Sub

            Dim keyFrame As EasingThicknessKeyFrame = CType(CType(Me.moveDownStoryboard.Children(0), ThicknessAnimationUsingKeyFrames).KeyFrames(0), EasingThicknessKeyFrame)

            _selectedItem += 1

            keyFrame.Value = New Thickness(0, CInt(Fix((Me.ActualHeight / ItemHeight) / 2)) * ItemHeight - (ItemHeight * _selectedItem), 0, 0)

            _isDownMoving = True
            moveDownStoryboard.Begin()

            OnSelectionChanged()

        End Sub
        Private Sub moveDownStoryboard_Completed(sender As Object, e As EventArgs)
            ' Clears the gate so the next down tick can move again.
            _isDownMoving = False

            'If the _refreshPosition = true then the active index has been changed by the API before the animation started
            If _refreshPosition Then
                SelectActiveIndex()
                _refreshPosition = False
            End If
        End Sub
        Private Sub rctDown_MouseLeave(sender As Object, e As Input.MouseEventArgs)
            downTimer.Stop()
        End Sub
        ''' <summary>
        ''' Same as the up press, except it ticks before starting the timer; the first repeat still
        ''' comes one interval later.
        ''' </summary>
        Private Sub rctDown_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
            If _selectedItem = -1 Then Exit Sub

            upTimer.Stop()
            downTimer_Tick(Me, Nothing)
            downTimer.Start()
        End Sub
        Private Sub rctDown_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
            downTimer.Stop()
        End Sub
#End Region

        Property ClickInterval As TimeSpan
            Get
                Return _clickInterval
            End Get
            Set(value As TimeSpan)
                ' Clamped to at least 10 ms so the key time of ClickInterval minus 10 ms is never
                ' negative; at exactly 10 ms that key time is zero.
                If value < TimeSpan.FromMilliseconds(10) Then value = TimeSpan.FromMilliseconds(10)

                _clickInterval = value

                ' Applies the same timing rule as the constructor: storyboards and timers share
                ' the interval, and the animation finishes 10 ms early.
                moveUpStoryboard.Duration = ClickInterval
                moveDownStoryboard.Duration = ClickInterval
                downTimer.Interval = ClickInterval
                upTimer.Interval = ClickInterval
                CType(CType(Me.moveUpStoryboard.Children(0), ThicknessAnimationUsingKeyFrames).KeyFrames(0), EasingThicknessKeyFrame).KeyTime = KeyTime.FromTimeSpan(ClickInterval.Subtract(TimeSpan.FromMilliseconds(10)))
                CType(CType(Me.moveDownStoryboard.Children(0), ThicknessAnimationUsingKeyFrames).KeyFrames(0), EasingThicknessKeyFrame).KeyTime = KeyTime.FromTimeSpan(ClickInterval.Subtract(TimeSpan.FromMilliseconds(10)))
                CType(Me.moveUpStoryboard.Children(0), ThicknessAnimationUsingKeyFrames).Duration = ClickInterval.Subtract(TimeSpan.FromMilliseconds(10))
                CType(Me.moveDownStoryboard.Children(0), ThicknessAnimationUsingKeyFrames).Duration = ClickInterval.Subtract(TimeSpan.FromMilliseconds(10))
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return _selectedItem
            End Get
            Set(value As Integer)

                ' Setting the current index again does nothing and raises no event. Because of the
                ' range check below, the selection can never be set to -1 here.
                If _selectedItem = value Then Exit Property

                ' Indexes below zero or beyond the last item are ignored.
                If value < 0 OrElse value > Me.ItemStack.Children.Count - 1 Then Exit Property

                _selectedItem = value

                SelectActiveIndex()

                OnSelectionChanged()
            End Set
        End Property
        ''' <summary>
        ''' Returns "" for an empty list; otherwise it indexes by _selectedItem directly. This
        ''' relies on AddItem and RemoveItem keeping that index in range while items exist.
        ''' </summary>
        Public ReadOnly Property SelectedStrongName As String
            Get
                If Me.ItemStack.Children.Count = 0 Then Return ""
                Return CType(Me.ItemStack.Children(_selectedItem), SelectBoxItem).StrongName
            End Get
        End Property
        ''' <summary>
        ''' Follows the same rules as SelectedStrongName.
        ''' </summary>
        Public ReadOnly Property SelectedTitle As String
            Get
                If Me.ItemStack.Children.Count = 0 Then Return ""
                Return CType(Me.ItemStack.Children(_selectedItem), SelectBoxItem).Title
            End Get
        End Property

        ''' <summary>
        ''' Snaps the control height to a whole number of rows, then to an odd count, so one row
        ''' lies exactly in the middle.
        ''' </summary>
        Private Sub UserControl_SizeChanged(sender As Object, e As SizeChangedEventArgs)
            Dim newYSize As Double = Double.NaN

            ' A remainder of exactly half a row rounds up and any other remainder rounds down.
            ' With ItemHeight 40, a height of 180 becomes 200; 190 becomes 160, which is 4 rows
            ' and is then raised below.
            If Me.ActualHeight Mod _itemHeight <> 0 Then
                'Height Control need to be called
                If ((Me.ActualHeight + (Me.ActualHeight Mod _itemHeight)) Mod _itemHeight) = 0 Then
                    'The space can be filled by increasing the height and filling the ControlBox
                    newYSize = Me.ActualHeight + (Me.ActualHeight Mod _itemHeight)
                Else
                    newYSize = Me.ActualHeight - (Me.ActualHeight Mod _itemHeight)
                End If
            Else
                newYSize = Me.ActualHeight
            End If

            'Check if the newYSize will give an even number of Items if so add one item height to make it uneven
            If ((newYSize / _itemHeight) Mod 2) = 0 Then
                ' Adding one row turns an even count odd; for example, 160 (4 rows) becomes 200 (5
                ' rows).
                newYSize += _itemHeight
            End If

            ' Setting Height can raise SizeChanged again, and that pass finds an already snapped,
            ' odd height and leaves it as is.
            Me.Height = newYSize

            ' Clips to the control's bounds so rows scrolled past the top or bottom are not drawn
            ' outside it.
            LayoutRoot.Clip = New RectangleGeometry(New Rect(New Point(0, 0), New Size(Me.ActualWidth, Me.ActualHeight)))

            If Me.ItemStack.Children.Count > 0 Then SelectActiveIndex()
        End Sub

        ''' <summary>
        ''' Moves the stack to the position for _selectedItem without setting either moving flag. It
        ''' always uses moveUpStoryboard, whose Completed handler then also runs.
        ''' </summary>
        Private Sub SelectActiveIndex()
            If _selectedItem = -1 Then
                Dim keyFrame As EasingThicknessKeyFrame = CType(CType(Me.moveUpStoryboard.Children(0), ThicknessAnimationUsingKeyFrames).KeyFrames(0), EasingThicknessKeyFrame)

                ' With no selection the offset uses index -1 plus 1. For 5 rows of 40 that gives
                ' 80 - (-39) = 119, which leaves the stack below the middle row.
                keyFrame.Value = New Thickness(0, CInt(Fix((Me.ActualHeight / ItemHeight) / 2)) * ItemHeight - (ItemHeight * _selectedItem + 1), 0, 0)

                moveUpStoryboard.Begin()
            Else
                Dim keyFrame As EasingThicknessKeyFrame = CType(CType(Me.moveUpStoryboard.Children(0), ThicknessAnimationUsingKeyFrames).KeyFrames(0), EasingThicknessKeyFrame)

                keyFrame.Value = New Thickness(0, CInt(Fix((Me.ActualHeight / ItemHeight) / 2)) * ItemHeight - (ItemHeight * _selectedItem), 0, 0)

                moveUpStoryboard.Begin()
            End If

        End Sub

        Private Sub OnSelectionChanged()
            ' The event's backing field is Nothing while no handler is attached, and then nothing
            ' is raised.
            If (SelectionChangedEvent Is Nothing) Then Exit Sub
            RaiseEvent SelectionChanged(Me, _selectedItem, If(Me.ItemStack.Children.Count = 0, "", CType(Me.ItemStack.Children(_selectedItem), SelectBoxItem).StrongName), If(Me.ItemStack.Children.Count = 0, "", CType(Me.ItemStack.Children(_selectedItem), SelectBoxItem).Title))
        End Sub
    End Class
End Namespace
