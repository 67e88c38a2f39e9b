Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input

Namespace OUTPUT___MainGUI
''' <summary>
''' Lets users swap entries between lists by dragging an element. A ghost adorner follows the
''' pointer during the drag.
''' </summary>
Public Class CustomContainer
    Private controls As List(Of DragContainerItem)
    Private DragSource As ListCollectionView
    Private DragTarget As ListCollectionView
    Private OrigIndex As Integer
    Private DragItem As Object
    Private DragElement As FrameworkElement
    Private GhostAdornder As BaseGhostAdorner
    Private ghostLayer As AdornerLayer

    ''' <summary>
    ''' Assign the list of controls to be dragged and dropped.
    ''' 
    ''' </summary>
    Public WriteOnly Property DragControls As List(Of DragContainerItem)
        Set(value As List(Of DragContainerItem))
            If value Is Nothing Then
                Throw New ArgumentNullException("DragControls")
            End If
            ' Every element gets the same list as its ItemsSource, so a swap in that list shows in
            ' all of them.
            controls = value
            For Each obj In value
                obj.Element.AllowDrop = True
                obj.Element.ItemsSource = controls
            Next
        End Set
    End Property

    ''' <summary>
    ''' Handler for drop.  Only should get drops if dragging the ghost adorner
    ''' and it has been dropped on a tabitem.  But may as well test 
    ''' if given parameters.
    ''' 
    ''' Note that calling SetCurrentValue will keep binding intact, rather
    ''' than clobbering it as the Selected property would normally do.
    ''' </summary>
    Private Sub HandleDrop(sender As Object, e As DragEventArgs)
        Dim item As FrameworkElement = TryCast(sender, FrameworkElement)
        ' Both the sender's and the dragged element's DataContext must be a List(Of
        ' DragContainerItem), or the conversion throws.
        Dim dropStuff As List(Of DragContainerItem) = item.DataContext
        Dim dragStuff As List(Of DragContainerItem) = DragElement.DataContext
        Dim dragCtrl As DragContainerItem = dragStuff.Find(Function(c) c.Element Is DragElement)
        Dim itemIndex = dragStuff.IndexOf(dragCtrl)
        ' Read before either write below, so the displaced entry is kept for the swap.
        Dim dropCtrl As DragContainerItem = dropStuff(itemIndex)
        ' The ghost is hidden and taken off the layer before the swap, so it does not linger after
        ' the drop.
        GhostAdornder.Visibility = Visibility.Hidden
        GhostAdornder.Ghost.RemoveHandler(UIElement.MouseMoveEvent, New MouseEventHandler(AddressOf HandleMouseMove))
        ghostLayer.Remove(GhostAdornder)
        dragStuff(itemIndex) = dropCtrl
        dropStuff(itemIndex) = dragCtrl
    End Sub

    ''' <summary>
    ''' Handler for click down on any tabitem in the source list.
    ''' Find the TabItem and populate drag variables
    ''' 
    ''' NOTE: content of tabitem must be Grid.
    ''' </summary>
    Private Sub HandlePreviewDown(sender As Object, e As MouseEventArgs)
        ' The sender must be a FrameworkElement, or TryCast gives Nothing and CaptureMouse throws.
        DragElement = TryCast(sender, FrameworkElement)
        ' Capturing the mouse sends the button-up to this element even when the pointer is
        ' released outside it.
        DragElement.CaptureMouse()
        ' The ghost is created here but only added to the adorner layer on the first mouse move.
        GhostAdornder = New BaseGhostAdorner(DragElement)
        AddHandler GhostAdornder.Ghost.PreviewMouseMove, AddressOf HandleMouseMove
    End Sub

    ''' <summary>
    ''' Handler invoked on mouse up.  It will happen whether it occurs
    ''' over a valid target or not.
    ''' 
    ''' It needs to release the mouse capture on the tab item.
    ''' If this is called while dragging is still active, it has not been
    ''' dropped onto a target.
    ''' </summary>
    Private Sub HandlePreviewUp(sender As Object, e As MouseButtonEventArgs)
        DragElement.ReleaseMouseCapture()
        RemoveHandler GhostAdornder.Ghost.PreviewMouseMove, AddressOf HandleMouseMove
        GhostAdornder.Visibility = Visibility.Hidden
        GhostAdornder.Ghost.RemoveHandler(UIElement.MouseMoveEvent, New MouseEventHandler(AddressOf HandleMouseMove))
        If ghostLayer IsNot Nothing Then
            ghostLayer.Remove(GhostAdornder)
        End If
    End Sub

    ''' <summary>
    ''' Handler invoked when mouse moved over tab item.  A drag can be considered
    ''' to be "processing" if "DragElement" contains a value.  In theory,
    ''' PreviewMouseUp should clear that, but that may not always occur.
    ''' 
    ''' This will create a new ghost adorner if needed or move the existing
    ''' one with the mouse.
    ''' 
    ''' </summary>
    Private Sub HandleMouseMove(sender As Object, e As MouseEventArgs)
        ' Ignore the move if no drag is in progress.
        If DragElement Is Nothing Or GhostAdornder Is Nothing Then
            Return
        End If


        ' A ghost that is not Visible is treated as not yet on the layer. The drop and mouse-up
        ' handlers set it back to Hidden when they remove it.
        If GhostAdornder.Visibility <> Visibility.Visible Then
            GhostAdornder.Visibility = Visibility.Visible
            ' First time here.  Tie our ghost to the parent canvas.
            ghostLayer = AdornerLayer.GetAdornerLayer(DragElement.Parent)
            ghostLayer.Add(GhostAdornder)
        End If
        ' Puts the ghost 10 units right of and below the pointer, relative to the parent. A
        ' pointer at (120, 40) places it at (130, 50).
        GhostAdornder.LeftOffset = e.GetPosition(DragElement.Parent).X + 10
        GhostAdornder.TopOffset = e.GetPosition(DragElement.Parent).Y + 10
    End Sub

End Class
End Namespace
