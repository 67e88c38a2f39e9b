' Provides a keyword plugin that rewrites queued text using a user-edited list of from/to string
' pairs. The pairs are ucReplacerItem entries held in the cmbReplacer combo box. Parse walks that
' list for each item taken from the queue. SaveSetting writes the list to an XML file through
' clsXmlBuilder, and LoadSetting rebuilds the list from that file. The Load and Save buttons ask
' for a file, remember its path in application settings and then call LoadSetting or SaveSetting.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class ucReplacer
    Implements IKeyword
    Implements INotifyPropertyChanged
    Public Shared ReadOnly TitleProperty As DependencyProperty =
     DependencyProperty.Register("Title",
                                 GetType(String),
                                 GetType(ucReplacer),
                                 New FrameworkPropertyMetadata("Replacer"))

    Public Shared ReadOnly DescriptionProperty As DependencyProperty =
     DependencyProperty.Register("Description",
                                 GetType(String),
                                 GetType(ucReplacer),
                                 New FrameworkPropertyMetadata("Replace any string with other string"))

    Public Shared ReadOnly ExampleProperty As DependencyProperty =
     DependencyProperty.Register("Example",
                                 GetType(String),
                                 GetType(ucReplacer),
                                 New FrameworkPropertyMetadata("ABC>BCA"))

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub RaisePropertyChanged(Title As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Title))
    End Sub

    Public Event Parsed As IKeyword.ParsedEventHandler Implements IKeyword.Parsed

    Private WithEvents DlgSave As System.Windows.Forms.SaveFileDialog
    Private WithEvents DlgOpen As System.Windows.Forms.OpenFileDialog

    Public Sub DataReceivedFromDevice(sender As System.Object, ByRef datas As clsQueueItems) Implements IKeyword.DataReceivedFromDevice
    End Sub

    Public Property Title As String Implements IKeyword.Title
        Get
            Return Me.GetValue(TitleProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(TitleProperty, value)
        End Set
    End Property

    Public Property Description As String Implements IKeyword.Description
        Get
            Return Me.GetValue(DescriptionProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(DescriptionProperty, value)
        End Set
    End Property

    Private _Active As Boolean = False
    ''' <summary>
    ''' Raises PropertyChanged only when the value really differs, so setting the same value twice
    ''' notifies nobody.
    ''' </summary>
    Public Property Active As Boolean Implements IKeyword.Active
        Get
            Return Me._Active
        End Get
        Set(ByVal value As Boolean)
            If Me._Active = value Then Exit Property
            Me._Active = value
            Me.RaisePropertyChanged("Active")
        End Set
    End Property

    Public Property Example As String
        Get
            Return Me.GetValue(ExampleProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(ExampleProperty, value)
        End Set
    End Property
    Public Property KeyStart As String Implements IKeyword.KeyStart
    Public Property KeyEnd As String Implements IKeyword.KeyEnd
    Public Property Progress As Double Implements IKeyword.Progress

    Public Sub New()
        Me.InitializeComponent()
        ' Starts with one blank pair so the list has an entry to edit. Parse skips it because its
        ' TextFrom is empty.
        Dim tmp As New ucReplacerItem
        Me.cmbReplacer.Items.Add(tmp)
    End Sub

    ''' <summary>
    ''' Rewrites each item returned by GetAllItems in place and then hands the list back to datas
    ''' with AddRange. AnyItemsFound is set to True on any replacement but never cleared here, so
    ''' the caller's starting value survives when nothing matched.
    ''' </summary>
    Public Sub Parse(ByRef datas As clsQueueItems, IKeyPluginIndex As Integer, ByRef AnyItemsFound As Boolean) Implements IKeyword.Parse
        Dim lsts As New List(Of clsQueueItem)
        lsts = datas.GetAllItems(InOutEnum.Unknown, True)
        Dim lstct As Integer = lsts.Count - 1

        For i As Integer = 0 To lstct
            Dim s As clsQueueItem = lsts(i)
            Dim sStr As String = s.Text

            For j As Integer = 0 To Me.cmbReplacer.Items.Count - 1
                Dim itm As ucReplacerItem = Me.cmbReplacer.Items(j)
                ' Repeats the replacement until TextFrom no longer occurs, so text produced by a
                ' replacement can match again. With TextFrom "aa", TextTo "a" and text "aaaa", the
                ' loop gives "aa", then "a", then exits. When TextTo itself contains TextFrom, as
                ' with "a" to "ab", the loop leaves after one replacement, because repeating would
                ' never end.
                Do
                    If String.IsNullOrEmpty(itm.TextFrom) Then Exit Do
                    If sStr.Contains(itm.TextFrom) = False Then Exit Do
                    sStr = sStr.Replace(itm.TextFrom, itm.TextTo)
                    AnyItemsFound = True
                    If itm.TextTo IsNot Nothing AndAlso itm.TextTo.Contains(itm.TextFrom) Then Exit Do
                Loop
            Next

            ' A second pass runs the pairs in reverse order, so the output of a later pair can
            ' still be caught by an earlier one. With pairs B>C then A>B, the text "A" becomes "B"
            ' in the forward pass and only becomes "C" here.
            For j As Integer = Me.cmbReplacer.Items.Count - 1 To 0 Step -1
                Dim itm As ucReplacerItem = Me.cmbReplacer.Items(j)
                Do
                    If String.IsNullOrEmpty(itm.TextFrom) Then Exit Do
                    If sStr.Contains(itm.TextFrom) = False Then Exit Do
                    sStr = sStr.Replace(itm.TextFrom, itm.TextTo)
                    AnyItemsFound = True
                    If itm.TextTo IsNot Nothing AndAlso itm.TextTo.Contains(itm.TextFrom) Then Exit Do
                Loop
            Next

            ' Writes the string back into the queue item with the item's own encoding. This
            ' happens for every item, even when nothing was replaced.
            s.FromString(sStr, s.Encoding)
        Next
        datas.AddRange(lsts.ToArray)
    End Sub

    Private Sub btnAdd_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim itm As New ucReplacerItem
        Me.cmbReplacer.Items.Add(itm)
        ' The new pair opens in edit mode and is selected in the open dropdown, so its strings can
        ' be typed straight away.
        itm.InEditMode = True
        Me.cmbReplacer.IsDropDownOpen = True
        Me.cmbReplacer.SelectedItem = itm
    End Sub

    Private Sub btnRemove_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            Me.cmbReplacer.Items.Remove(Me.cmbReplacer.SelectedItem)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnLoad_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnLoad.Click

        ' The dialog is built once and then reused. Only on that first use is it preset from the
        ' path of the last successful load; later opens keep whatever the dialog object itself
        ' last held.
        If DlgOpen Is Nothing Then
            DlgOpen = New System.Windows.Forms.OpenFileDialog
            DlgOpen.Filter = "XML (*.xml)|*.xml"
            DlgOpen.FilterIndex = 1
            Dim initFileName As String = My.Settings.InitFileReplacerLoad
            If String.IsNullOrEmpty(initFileName) = False Then
                Dim fi As New System.IO.FileInfo(initFileName)
                DlgOpen.InitialDirectory = fi.Directory.FullName
                DlgOpen.FileName = fi.FullName
            End If
        End If
        If DlgOpen.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        Dim f As New System.IO.FileInfo(DlgOpen.FileName)
        ' The chosen path is stored and saved before loading, so the next session's dialog starts
        ' there even if LoadSetting fails.
        My.Settings.InitFileReplacerLoad = f.FullName
        My.Settings.Save()
        LoadSetting(f)

    End Sub

    Private Sub btnSave_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSave.Click
        ' Uses the same one-time, lazy setup as the load dialog, but with its own remembered save
        ' path.
        If DlgSave Is Nothing Then
            DlgSave = New System.Windows.Forms.SaveFileDialog
            DlgSave.Filter = "XML (*.xml)|*.xml"
            DlgSave.FilterIndex = 1
            Dim initFileName As String = My.Settings.InitFileReplacerSave
            If String.IsNullOrEmpty(initFileName) = False Then
                Dim fi As New System.IO.FileInfo(initFileName)
                DlgSave.InitialDirectory = fi.Directory.FullName
                DlgSave.FileName = fi.FullName
            End If
        End If
        If DlgSave.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        Dim f As New System.IO.FileInfo(DlgSave.FileName)
        My.Settings.InitFileReplacerSave = f.FullName
        My.Settings.Save()
        SaveSetting(f)
    End Sub

    ''' <summary>
    ''' Stores each pair under section "Replacer" with three-digit keys ITEM_000, ITEM_001 and so
    ''' on, one value for TextFrom and one for TextTo.
    ''' </summary>
    Public Sub SaveSetting(fi As System.IO.FileInfo) Implements IKeyword.SaveSetting
        Dim sBuild As New clsXmlBuilder
        Dim i As Integer
        For i = 0 To Me.cmbReplacer.Items.Count - 1
            Dim c As ucReplacerItem = Me.cmbReplacer.Items(i)
            sBuild.Modify(fi.FullName, "Replacer", "ITEM_" & i.ToString("000"), "TextFrom", c.TextFrom)
            sBuild.Modify(fi.FullName, "Replacer", "ITEM_" & i.ToString("000"), "TextTo", c.TextTo)
        Next
        ' After the For loop, i equals the item count, so a marker pair of "eof" values is written
        ' at the next index. Two items give ITEM_000, ITEM_001 and the marker at ITEM_002, and an
        ' empty list puts the marker at ITEM_000. LoadSetting stops at the marker, so entries
        ' stored after it are not read.
        sBuild.Modify(fi.FullName, "Replacer", "ITEM_" & i.ToString("000"), "TextFrom", "eof")
        sBuild.Modify(fi.FullName, "Replacer", "ITEM_" & i.ToString("000"), "TextTo", "eof")

    End Sub
    Public Sub LoadSetting(fi As System.IO.FileInfo) Implements IKeyword.LoadSetting
        Dim sBuild As New clsXmlBuilder
        sBuild.SaveModifyFlagAfterReadSingleValue = False
        ' The list is cleared first. A file whose first entry is the marker therefore leaves no
        ' pairs at all, not even the blank one the constructor adds.
        Me.cmbReplacer.Items.Clear()
        Dim i As Integer
        Dim sTextFrom As String = ""
        Dim sTextTo As String = ""
        Do
            Dim bRet As Boolean = False
            If sBuild.ReadSingleValue(fi.FullName, "Replacer", "ITEM_" & i.ToString("000"), "TextFrom", sTextFrom, "eof") = True Then
                If sBuild.ReadSingleValue(fi.FullName, "Replacer", "ITEM_" & i.ToString("000"), "TextTo", sTextTo, "eof") = True Then
                    bRet = True
                    ' Reading ends when either value cannot be read or when both equal "eof". As a
                    ' result, a real pair replacing "eof" with "eof" can never be loaded.
                    If sTextFrom = "eof" And sTextTo = "eof" Then bRet = False
                    If bRet Then
                        Dim rItem As New ucReplacerItem
                        rItem.TextFrom = sTextFrom
                        rItem.TextTo = sTextTo
                        Me.cmbReplacer.Items.Add(rItem)
                    End If
                End If
            End If
            If bRet = False Then Exit Sub
            i += 1
        Loop
    End Sub

    Public Sub Clear() Implements IKeyword.Clear

    End Sub

End Class
