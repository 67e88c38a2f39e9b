Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports MAINInterface.TB.Projects.PluginManager

Namespace OUTPUT___MainGUI.Controls
    ''' <summary>
    ''' The cover flow of the main window (MainWindow.xaml "flow"): one ucCoverCanvas per plugin
    ''' panel, the selected cover in front and centred, its neighbours smaller to the sides.
    ''' AddCover moves the plugin's panel into the cover's DestinationGrid_ucCoverCanvas; the
    ''' element handed on by FlowCoverSelected has that grid as FrameWorkElementSource, so the
    ''' window can move it into its host and back. Clicking the front cover selects it; clicking
    ''' another cover or turning the wheel navigates.
    ''' </summary>
    Public Class FlowControl
        Inherits Grid

        ''' <summary>Raised when the front cover is clicked.</summary>
        Public Event FlowCoverSelected As FlowCoverIndexChangedDelegate
        ''' <summary>Raised when navigation changes the front cover.</summary>
        Public Event IndexChanged(sender As Object, OldIndex As Integer, NewIndex As Integer)

        Private ReadOnly _elements As New List(Of clsGuiInfo)
        Private ReadOnly _covers As New List(Of ucCoverCanvas)
        Private _selectedIndex As Integer = -1

        Public Sub New()
            Background = Brushes.Transparent
            ClipToBounds = True
            AddHandler SizeChanged, Sub() ArrangeCovers()
        End Sub

        ''' <summary>Index of the front cover; -1 while there is none.</summary>
        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
        End Property

        ''' <summary>The element of the front cover, or Nothing.</summary>
        Public ReadOnly Property SelectedObject As clsGuiInfo
            Get
                If _selectedIndex < 0 OrElse _selectedIndex >= _elements.Count Then Return Nothing
                Return _elements(_selectedIndex)
            End Get
        End Property

        ''' <summary>The group name (clsMainGui.GetTitleOfGuiInfo) of the front cover, or "".</summary>
        Public ReadOnly Property SelectedObjectGroupName As String
            Get
                If SelectedObject Is Nothing Then Return ""
                Return clsMainGui.GetTitleOfGuiInfo(SelectedObject)
            End Get
        End Property

        ''' <summary>
        ''' Adds a cover for gi: its panel (FrameWorkElementSource, a Grid) leaves its parent and goes
        ''' into a new ucCoverCanvas of the given size. Index returns the new cover's index. The first
        ''' cover becomes the front cover.
        ''' </summary>
        Public Sub AddCover(gi As clsGuiInfo, CoverSize As Size, ByRef Index As Integer)
            Dim cover As New ucCoverCanvas With {
                .Width = CoverSize.Width,
                .Height = CoverSize.Height,
                .HorizontalAlignment = HorizontalAlignment.Center,
                .VerticalAlignment = VerticalAlignment.Center}
            Dim panel = TryCast(gi.FrameWorkElementSource, FrameworkElement)
            If panel IsNot Nothing Then
                Dim oldParent = TryCast(panel.Parent, Panel)
                If oldParent IsNot Nothing Then oldParent.Children.Remove(panel)
                cover.DestinationGrid_ucCoverCanvas.Children.Add(panel)
            End If
            cover.SetTitle(clsMainGui.GetTitleOfGuiInfo(gi))

            Dim element As New clsGuiInfo With {
                .Title = gi.Title,
                .Parent = gi.Parent,
                .ValueInfo = gi.ValueInfo,
                .FrameWorkElementSource = cover.DestinationGrid_ucCoverCanvas}

            _elements.Add(element)
            _covers.Add(cover)
            Index = _covers.Count - 1
            Dim coverIndex As Integer = Index
            AddHandler cover.MouseLeftButtonUp, Sub(s, e) Cover_Click(coverIndex)
            Children.Add(cover)
            If _selectedIndex < 0 Then _selectedIndex = 0
            ArrangeCovers()
        End Sub

        ''' <summary>Index of the first cover whose group name or title is Name; -1 if none.</summary>
        Public Function GetIndex(Name As String) As Integer
            For i As Integer = 0 To _elements.Count - 1
                If clsMainGui.GetTitleOfGuiInfo(_elements(i)) = Name Then Return i
            Next
            For i As Integer = 0 To _elements.Count - 1
                If _elements(i).Title = Name Then Return i
            Next
            Return -1
        End Function

        ''' <summary>Brings the cover at Index to the front; an index outside the covers is ignored.</summary>
        Public Sub NavigateTo(Index As Integer)
            If Index < 0 OrElse Index >= _covers.Count OrElse Index = _selectedIndex Then Return
            Dim oldIndex As Integer = _selectedIndex
            _selectedIndex = Index
            ArrangeCovers()
            RaiseEvent IndexChanged(Me, oldIndex, _selectedIndex)
        End Sub

        ''' <summary>Brings the cover of the group (or title) Name to the front.</summary>
        Public Sub NavigateTo(Name As String)
            NavigateTo(GetIndex(Name))
        End Sub

        Private Sub Cover_Click(Index As Integer)
            If Index = _selectedIndex Then
                RaiseEvent FlowCoverSelected(Me, Index, _elements(Index))
            Else
                NavigateTo(Index)
            End If
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseWheelEventArgs)
            MyBase.OnMouseWheel(e)
            NavigateTo(_selectedIndex + If(e.Delta > 0, -1, 1))
        End Sub

        ''' <summary>
        ''' The front cover fills most of the control; each step to the side halves the remaining
        ''' size, shifts by a part of the width and lies further back.
        ''' </summary>
        Private Sub ArrangeCovers()
            If _covers.Count = 0 OrElse ActualWidth <= 0 OrElse ActualHeight <= 0 Then Return
            For i As Integer = 0 To _covers.Count - 1
                Dim cover = _covers(i)
                Dim fit As Double = System.Math.Min(ActualWidth / cover.Width, ActualHeight / cover.Height) * 0.8
                Dim offset As Integer = i - _selectedIndex
                Dim distance As Integer = System.Math.Abs(offset)
                Dim scale As Double = If(distance = 0, fit, fit * 0.6 / System.Math.Sqrt(distance))
                Dim shift As Double = System.Math.Sign(offset) * (cover.Width * fit * 0.5 + (distance - 1) * cover.Width * fit * 0.25)
                If distance = 0 Then shift = 0
                cover.LayoutTransform = New ScaleTransform(scale, scale)
                cover.RenderTransform = New TranslateTransform(shift, 0)
                cover.Opacity = If(distance = 0, 1.0, System.Math.Max(0.2, 0.8 - distance * 0.15))
                Panel.SetZIndex(cover, 1000 - distance)
            Next
        End Sub
    End Class
End Namespace
