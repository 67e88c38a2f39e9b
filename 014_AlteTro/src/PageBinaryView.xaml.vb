' Shows queued terminal traffic as rows in a WPF data grid. Items from either direction are
' numbered and appended on the grid's dispatcher thread, but only while Active is set. A 100 ms
' timer then trims the oldest rows below HistoryDepth and scrolls to the end. Settings and the
' shown rows are stored through an XML builder as encoded "Item_n" values, and loading replays
' them through the same add path. Selection is mirrored onto the row objects, and selected rows
' can be copied as hex text.
Imports System.IO
Imports System.Text
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Windows.Media
Imports AlteTro.TB.Web.WPF
Imports AlteTro.TB.Math
Imports AlteTro.TB.String

Partial Public Class PageBinaryView
    Implements ITerminalDsp

    Private Class clsAddItem

        Public value As String
        Public Enc As Encoding
        Public FromDevice As Boolean
    End Class

    Public Event SendToDevice As ITerminalDsp.SendToDeviceEventHandler Implements ITerminalDsp.SendToDevice
    Public Event SendToUser As ITerminalDsp.SendToUserEventHandler Implements ITerminalDsp.SendToUser

    Public Property SelectionInfo As SelectionInfo Implements ITerminalDsp.SelectionInfo
    Public Property Encoding As Encoding Implements ITerminalDsp.Encoding

    ''' <summary>
    ''' Running row number, raised before use so the first row after Clear is 1; after 32767 it
    ''' wraps, giving the sequence 32767, 0, 1.
    ''' </summary>
    Dim _Index As Integer = 0
    Dim ListData As New ObservableCollection(Of clsHexRowData)
    Private WithEvents _ScrollTimer As New DispatcherTimer

    ''' <summary>
    ''' Set by SelectionChanged and read and reset by the next left-button release, so it only
    ''' reflects the click just finished.
    ''' </summary>
    Dim _AnythingSelected As Boolean


    Public Property PluginIndex As Integer Implements ITerminalDsp.PluginIndex

    Public ReadOnly Property Icon As ImageSource Implements ITerminalDsp.Icon
        Get
            Return New Imaging.BitmapImage(modWeb.GetNavigationUri("/Images/Encoding.png"))
        End Get
    End Property

    Public ReadOnly Property PublicToolbar As TabItem Implements ITerminalDsp.PublicToolbar
        Get
            Return Nothing
        End Get
    End Property

    Public Property HistoryDepth As Integer
        Get
            Return GetValue(HistoryDepthProperty)
        End Get
        Set(value As Integer)
            SetValue(HistoryDepthProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The trim loop keeps fewer rows than this value: with the default 99 and 120 rows, 22 are
    ''' removed and 98 remain; a depth of zero or less empties the list.
    ''' </summary>
    Public Shared ReadOnly HistoryDepthProperty As DependencyProperty = _
           DependencyProperty.Register("HistoryDepth", GetType(Integer), GetType(PageBinaryView), _
           New FrameworkPropertyMetadata(99))


    Public Property Active As Boolean
        Get
            Return GetValue(ActiveProperty)
        End Get
        Set(value As Boolean)
            SetValue(ActiveProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ActiveProperty As DependencyProperty = _
           DependencyProperty.Register("Active", GetType(Boolean), GetType(PageBinaryView), _
           New FrameworkPropertyMetadata(False, AddressOf OnActiveChanged))
    ''' <summary>
    ''' Forwards to the instance overload with the old value and the instance's current Active
    ''' value.
    ''' </summary>
    Private Shared Sub OnActiveChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, PageBinaryView).OnActiveChanged(CBool(e.OldValue), DirectCast(d, PageBinaryView).Active)
    End Sub
    ''' <summary>
    ''' Plain copy of Active that AddItem reads, because reading the dependency property from a
    ''' non-UI thread would fail the dispatcher access check.
    ''' </summary>
    Private _Active As Boolean = False


    ''' <summary>
    ''' Updating the checkbox raises chkActive_Checked, which writes the same value back to Active;
    ''' an unchanged value raises no new change, so this does not loop.
    ''' </summary>
    Protected Overridable Sub OnActiveChanged(oldActive As Boolean, newActive As Boolean)
        _Active = newActive
        chkActive.IsChecked = _Active
    End Sub

    Public Sub Clear() Implements ITerminalDsp.Clear
        If ListData IsNot Nothing Then
            ListData.Clear()
            _Index = 0
        End If

    End Sub

    Public ReadOnly Property PluginTitle As String Implements ITerminalDsp.PluginTitle
        Get
            Return "Binary view"
        End Get
    End Property

    Public ReadOnly Property Grid As Grid Implements ITerminalDsp.Grid
        Get
            Return ShareGrid
        End Get
    End Property

    ''' <summary>
    ''' Device and user traffic both feed one list, each returned item appended in order.
    ''' </summary>
    Public Sub OnDataReceivedFromDevice(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromDevice
        Dim lItemsToAdd = datas.GetAllItems(InOutEnum.Unknown, False)
        For i As Integer = 0 To lItemsToAdd.Count - 1
            Dim lItem = lItemsToAdd(i)
            AddItem(lItem)
        Next i

    End Sub

    Public Sub OnDataReceivedFromUser(sender As Object, ByRef datas As clsQueueItems) Implements ITerminalDsp.OnDataReceivedFromUser
        Dim lItemsToAdd = datas.GetAllItems(InOutEnum.Unknown, False)
        For i As Integer = 0 To lItemsToAdd.Count - 1
            Dim lItem = lItemsToAdd(i)
            AddItem(lItem)
        Next i
    End Sub

    ''' <summary>
    ''' Drops the item while inactive; it may be called from any thread, and Dispatcher.Invoke
    ''' blocks the caller until the row is added on the UI thread.
    ''' </summary>
    Private Sub AddItem(item As clsQueueItem)
        If Not _Active Then Exit Sub

        Dim lAdd = New clsHexRowData
        _Index += 1
        lAdd.Data = item
        If _Index > 32767 Then _Index = 0
        If _Index > 32767 Then _Index = 0

        lAdd.LineNumber = _Index

        If dgv.Dispatcher.CheckAccess = False Then
            Dim d As New AddHexRowDelegate(AddressOf AddHexRow)
            dgv.Dispatcher.Invoke(d, lAdd)
        Else
            AddHexRow(lAdd)
        End If

    End Sub
    Private Delegate Sub AddHexRowDelegate(ByVal cHexRow As clsHexRowData)
    Private Sub AddHexRow(ByVal cHexRow As clsHexRowData)
        ListData.Add(cHexRow)

        ' The tick handler disables the timer, so new rows restart it and trimming and scrolling
        ' follow within 100 ms.
        If _ScrollTimer.IsEnabled = False Then
            _ScrollTimer.Start()
        End If
    End Sub


    Private Delegate Sub AddItemDelegate(obj As Object)


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _ScrollTimer.Interval = TimeSpan.FromMilliseconds(100)
        _ScrollTimer.Start()


        dgv.ItemsSource = ListData
        ' Resets numbering so the first row gets 1.
        Clear()

    End Sub

    Private Sub txtHistoryDepth_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtHistoryDepth.TextChanged
        Try
            ' Any exception from the conversion leaves HistoryDepth at its previous value.
            Me.HistoryDepth = myVal(txtHistoryDepth.Text, True)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub PageBinaryView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        _ScrollTimer.Start()
        dgv.DataContext = ListData
    End Sub

    Public Sub LoadSetting(fi As FileInfo) Implements ITerminalDsp.LoadSetting
        Dim X = New clsXmlBuilder
        Dim lTemp = ""
        ' Passes the current depth as the default, so a missing key keeps it; the string result
        ' converts implicitly to Integer.
        If X.ReadSingleValue(fi.FullName, "PageBinaryView", Title, "HistoryDepth", lTemp, HistoryDepth.ToString) Then
            HistoryDepth = lTemp
        End If

        If X.ReadSingleValue(fi.FullName, "PageBinaryView", Title, "Active", lTemp, "0") Then
            ' CInt(True) is -1, which converts back to True, so "1" activates and any other text
            ' deactivates; this updates _Active, which decides whether the replayed rows below are
            ' kept.
            Active = CInt(lTemp = "1")
        End If


        Clear()
        ' Reads Item_0 upward and stops at the first missing or empty value, which is the
        ' terminator written by SaveSetting.
        For i As Integer = 0 To 9999
            lTemp = ""
            If X.ReadSingleValue(fi.FullName, "Data", "Binary", "Item_" & i.ToString, lTemp, "") Then
                If String.IsNullOrEmpty(lTemp) Then Exit Sub
                Dim lItem As New clsQueueItem
                ' Reverses the TB_Encode(…, 2) step in SaveSetting before the text is parsed back
                ' into a queue item.
                lTemp = TB_Decode(lTemp, 2)

                lItem.FromString(lTemp)
                AddItem(lItem)
            Else
                Exit Sub
            End If
        Next

    End Sub

    Public Sub SaveSetting(fi As FileInfo) Implements ITerminalDsp.SaveSetting
        Dim X = New clsXmlBuilder
        X.Modify(fi.FullName, "PageBinaryView", Title, "HistoryDepth", HistoryDepth.ToString)

        X.Modify(fi.FullName, "PageBinaryView", Title, "Active", If(Active, "1", "0"))

        ' When the loop completes, i equals ListData.Count, so with 5 rows Item_0 to Item_4 are
        ' written and Item_5 gets the empty terminator.
        Dim i = 0
        For i = 0 To ListData.Count - 1
            Dim lItem = ListData(i).Data
            Dim lTemp = lItem.ToString
            lTemp = TB_Encode(lTemp, 2)
            X.Modify(fi.FullName, "Data", "Binary", "Item_" & i.ToString, lTemp)
            ' For .bak files the loop exits at i = 21, so the terminator lands on Item_21 and the
            ' backup holds Item_0 to Item_20.
            If fi.Extension = ".bak" And i > 20 Then Exit For

        Next
        X.Modify(fi.FullName, "Data", "Binary", "Item_" & i.ToString, "")
    End Sub


    Private Sub chkActive_Checked(sender As Object, e As RoutedEventArgs) Handles chkActive.Checked, chkActive.Unchecked
        Me.Active = chkActive.IsChecked
    End Sub

    ''' <summary>
    ''' Joins the HexText of the selected rows with newlines and trims trailing CR and LF characters
    ''' before replacing the clipboard text.
    ''' </summary>
    Private Sub itemCopy_Click(sender As Object, e As RoutedEventArgs)
        Dim x = DirectCast(sender, MenuItem)

        Dim lTemp As String = ""

        For Each item As clsHexRowData In dgv.SelectedItems
            lTemp &= item.HexText & vbNewLine
        Next
        lTemp = lTemp.TrimEnd(vbCrLf.ToArray)
        Clipboard.Clear()
        Clipboard.SetText(lTemp)
    End Sub


    ''' <summary>
    ''' A click that changed no selection, such as a click on the only selected row, clears the
    ''' selection.
    ''' </summary>
    Private Sub dgv_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgv.MouseLeftButtonUp
        If Not _AnythingSelected Then
            dgv.SelectedIndex = -1
        End If
        _AnythingSelected = False
    End Sub

    Private Sub dgv_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgv.SelectionChanged
        ' Mirrors grid selection onto each row object's IsSelected flag.
        For Each lItem As clsHexRowData In e.RemovedItems
            lItem.IsSelected = False
        Next
        For Each lItem As clsHexRowData In e.AddedItems
            lItem.IsSelected = True
        Next
        _AnythingSelected = e.RemovedItems.Count > 0 Or e.AddedItems.Count > 0
    End Sub

    Private Sub _ScrollTimer_Tick(sender As Object, e As EventArgs) Handles _ScrollTimer.Tick
        ' Stays off until AddHexRow restarts it, so the timer idles while no rows arrive.
        _ScrollTimer.IsEnabled = False
        If ListData.Count > 0 Then

            Do
                If ListData.Count = 0 OrElse ListData.Count < HistoryDepth Then Exit Do
                ListData.RemoveAt(0)
            Loop
            Try

                ' Expects the grid's first visual child to be a Decorator wrapping its
                ' ScrollViewer; before the template is applied, or if the cast fails, the
                ' exception is swallowed and scrolling is skipped.
                If VisualTreeHelper.GetChildrenCount(dgv) > 0 Then
                    Dim border = DirectCast(VisualTreeHelper.GetChild(dgv, 0), Decorator)
                    If border IsNot Nothing Then
                        Dim lScrollViewer = border.Child
                        DirectCast(lScrollViewer, ScrollViewer).ScrollToEnd()
                    End If
                End If
            Catch ex As Exception

            End Try

        End If
    End Sub
    Private Sub Item_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
    End Sub

End Class
