' A WPF page that shows the selected script's snapshots in a data grid, records new snapshots,
' each followed by a delay entry, lets the user set a delay row's duration with a slider, and
' saves the script. All shared state is read from Application.cStatic: the script list, the
' selected script index, the recording and running flags, and the language. On load the page binds
' itself, registers as cStatic.PagePlay and starts a 50 ms timer that mirrors the plugin's pause
' progress. The script's SnapshotIndex drives the grid selection, and TakeSnapshot writes the grid
' selection back into it. Edits show the save button, and the save itself runs later through the
' dispatcher.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports TB_Language_Editor.TB.SystemMain.Language
Imports MilaLia.TB.String
Imports MilaLia.TB.Math


Public Class PagePlay
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Declared WithEvents so that SnapshotIndex changes move the grid selection; UpdateView
    ''' reassigns it to the selected script, which moves the handler to that script.
    ''' </summary>
    Private WithEvents ScriptItem As ScriptItem
    Private WithEvents cLang As clsLanguage2011
    Private WithEvents TmrDelayCheck As New System.Windows.Threading.DispatcherTimer
    Private cPlayRecord As New clsPlayRecord
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#Region "Property"
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

#Region "Bindings"
    Private WithEvents cStat As clsStatic
    ''' <summary>
    ''' Raises PropertyChanged so that XAML bindings against the page, whose DataContext is the page
    ''' itself, refresh; the setter also rewires cStat's event handler.
    ''' </summary>
    Property cStatic As clsStatic
        Get
            Return cStat
        End Get
        Set(value As clsStatic)
            cStat = value
            Me.RaisePropertyChanged("cStatic")
        End Set
    End Property

#End Region

#End Region

    ''' <summary>
    ''' LayoutUpdated fires often, so this runs the load logic only while cStatic is still Nothing;
    ''' once Loaded has set it, this handler does nothing.
    ''' </summary>
    Private Sub PagePlay_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
        If cStatic Is Nothing Then
            PagePlay_Loaded(Nothing, Nothing)
        End If
    End Sub

    Private Sub PagePlay_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.DataContext = Me
        cStatic = Application.cStatic
        UpdateView()
        ' Reference comparison: the texts are reloaded, and the LanguageChanged handler attached,
        ' only when the language object has changed.
        If cLang Is Application.cStatic.Language Then
        Else
            cLang = Application.cStatic.Language
            Call Me.RefreshLanguage()
        End If
        cStatic.PagePlay = Me
        ' Forces an initial refresh, since the handler ignores the property name and always calls
        ' UpdateView.
        cStat_PropertyChanged(Me, New PropertyChangedEventArgs("AdminModeActive"))

        TmrDelayCheck.Start()
    End Sub


    Private Sub RefreshLanguage()
        Try
            Dim cText As String = ""
            ' GetWord fills cText by reference and returns whether it succeeded, so a missing key
            ' leaves the current text in place.
            If cStatic.Language.GetWord("JALRENOR-Wizard.txtPlayManual", cText) Then
                txtPlayManual.Text = cText
            End If
        Catch ex As Exception

        End Try
    End Sub


    Private Sub cStat_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles cStat.PropertyChanged
        UpdateView()
    End Sub

    ''' <summary>
    ''' An out-of-range script index throws here and is swallowed, which leaves the previous view in
    ''' place; recording mode shows the snapshot button and allows row deletion.
    ''' </summary>
    Private Sub UpdateView()
        Try

            ScriptItem = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex)

            dgv1.ItemsSource = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems
            TitleGrid.DataContext = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex)
            TitleGridEdit.DataContext = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex)
            If cStat.IsRecording Then
                btnTakeSnapshop.Visibility = Windows.Visibility.Visible
                dgv1.CanUserDeleteRows = True
            Else
                btnTakeSnapshop.Visibility = Windows.Visibility.Collapsed
                dgv1.CanUserDeleteRows = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the grid selection into each snapshot's IsItemSelected flag; if any added snapshot's
    ''' first property is a delay entry, the slider is shown with that value, and the last such item
    ''' wins.
    ''' </summary>
    Private Sub dgv1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgv1.SelectionChanged
        Dim lDelay As Boolean = False
        Dim sDelay As String = ""
        Try
            If e.RemovedItems IsNot Nothing Then
                For Each snap As Snapshot In e.RemovedItems
                    snap.IsItemSelected = False
                Next
            End If

            If e.AddedItems IsNot Nothing Then
                For Each snap As Snapshot In e.AddedItems
                    snap.IsItemSelected = True
                    If snap.PropList.Count > 0 Then
                        If snap.PropList(0).Contains("#SYSTEM#|DelayMs") Then
                            lDelay = True
                            sDelay = snap.PropList(0)
                            ' The appended ";" gives a value at the very end of the string a
                            ' closing delimiter that matches the ";" end marker passed in.
                            sDelay = MAINInterface.TB.String.ExtractStringFromString(sDelay & ";", 0, "#SYSTEM#|DelayMs=", ";")
                        End If
                    End If
                Next

            End If
        Catch ex As Exception

        End Try
        Try
            Try
                ' Scrolls one row past the selection so the next row is visible; on the last row
                ' the index is out of range, and the fallback scrolls to the selected row itself.
                dgv1.ScrollIntoView(dgv1.Items(dgv1.SelectedIndex + 1))
            Catch ex As Exception
                dgv1.ScrollIntoView(dgv1.SelectedItem)
            End Try

        Catch ex As Exception

        End Try
        Try
            If lDelay Then
                SliderDelay.Visibility = Windows.Visibility.Visible

                If Not String.IsNullOrEmpty(sDelay) Then
                    Try
                        ' Setting Value raises SliderDelay_ValueChanged, which rewrites the row's
                        ' delay and title; a value myVal cannot convert leaves the slider
                        ' unchanged.
                        SliderDelay.Value = myVal(sDelay)
                    Catch ex As Exception

                    End Try
                End If
            Else
                SliderDelay.Visibility = Windows.Visibility.Collapsed
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub ScriptItem_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles ScriptItem.PropertyChanged
        Select Case e.PropertyName
            Case "SnapshotIndex"
                Try
                    dgv1.Focus()
                Catch ex As Exception

                End Try
                ' A SnapshotIndex set from outside the page, for example while a script runs,
                ' selects that row; -1 clears the selection.
                dgv1.SelectedIndex = ScriptItem.SnapshotIndex
        End Select
    End Sub
    Private Sub cLang_LanguageChanged(NewLanguage As clsWordItems) Handles cLang.LanguageChanged
        Call Me.RefreshLanguage()
    End Sub

    Public Sub New()
        InitializeComponent()
        TmrDelayCheck.Interval = TimeSpan.FromMilliseconds(50)
    End Sub

    Private Sub TmrDelayCheck_Tick(sender As Object, e As EventArgs) Handles TmrDelayCheck.Tick
        Try
            If Application.cStatic.IsRunning Then
                ' While a script runs, the bar shows the plugin's pause percentage; otherwise it
                ' is reset to zero, and any failure is ignored.
                ProgDelay.Value = Application.cStatic.SystemPlugin.GetPausePercent()
            Else
                ProgDelay.Value = 0
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub dgv1_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgv1.CellEditEnding
        Try
            ' Cell edits offer saving only outside recording mode.
            If Application.cStatic.IsRecording = False Then
                btnSave.Visibility = Windows.Visibility.Visible
                btnSave.IsEnabled = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Try
            ' BeginInvoke defers the save until the current event finishes; on success the button
            ' stays visible but disabled.
            Dispatcher.BeginInvoke(
                Sub()
                    Try
                        If Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SaveToFile() Then
                            btnSave.Visibility = Windows.Visibility.Visible
                            btnSave.IsEnabled = False
                        Else
                            MessageBox.Show("#Error saving script")
                        End If
                    Catch ex As Exception

                    End Try
                End Sub)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnTakeSnapshop_Click(sender As Object, e As RoutedEventArgs) Handles btnTakeSnapshop.Click
        TakeSnapshot()
    End Sub
    ''' <summary>
    ''' Selects the last row and adds properties at that index, then moves the selection forward one
    ''' row. It inserts a delay snapshot one row after that, using the slider's current
    ''' milliseconds, and steps forward again. If the properties arrive as one row after the old
    ''' last row, the selection ends on the new delay row.
    ''' </summary>
    Public Sub TakeSnapshot()
        Try

            Dim idx = SetRowIndexToLScript()
            ' On an empty grid this is -1, which SetRowIndexToLScript maps to Count - 1.
            dgv1.SelectedIndex = dgv1.Items.Count - 1

            idx = SetRowIndexToLScript()
            If cPlayRecord.AddPropertiesFromSettingsManager(Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems, idx) Then
                dgv1.SelectedIndex += 1
                idx = SetRowIndexToLScript()
                Dim delaysnapshot As New Snapshot With {.Title = "Delay"}
                delaysnapshot.PropList.Add("#SYSTEM#|DelayMs=" & SliderDelay.Value.ToString("0"))
                Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.Insert(idx + 1, delaysnapshot)

                idx = SetRowIndexToLScript()
                dgv1.SelectedIndex += 1
                idx = SetRowIndexToLScript()

                Try
                    dgv1.ScrollIntoView(dgv1.SelectedItem)
                Catch ex As Exception

                End Try
            End If

        Catch ex As Exception

        End Try
    End Sub
    Private Function SetRowIndexToLScript() As Integer
        ' Clamps the script index to the last script; with no scripts it becomes -1, and the next
        ' line throws into the caller's catch.
        Application.cStatic.SelectedScriptIndex = Math.Min(Application.cStatic.SelectedScriptIndex, Application.cStatic.LScripts.Count - 1)
        Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotIndex = dgv1.SelectedIndex
        Dim iSelIdx As Integer = -1
        iSelIdx = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotIndex
        ' With no selection the last item is used; for example, 5 items and SelectedIndex -1 give
        ' 4.
        If iSelIdx < 0 Then iSelIdx = Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotItems.Count - 1

        Return iSelIdx
    End Function

    ''' <summary>
    ''' Writes the slider value into the selected row's first property and rebuilds its title as
    ''' "name (Ns)". For example, "Delay (2s)" at 3000 ms becomes "Delay (3s)".
    ''' </summary>
    Private Sub SliderDelay_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SliderDelay.ValueChanged
        Try
            Dim iSelIdx As Integer = dgv1.SelectedIndex
            If ScriptItem IsNot Nothing Then
                ScriptItem.SnapshotItems(iSelIdx).PropList(0) = "#SYSTEM#|DelayMs=" & SliderDelay.Value.ToString("0")
                Dim sTitle As String = ScriptItem.SnapshotItems(iSelIdx).Title
                Dim iPos As Integer = sTitle.IndexOf("(")
                ' Requiring iPos > 0 keeps a title that starts with "(" whole, instead of reducing
                ' it to an empty name.
                If iPos > 0 Then sTitle = sTitle.Substring(0, iPos)
                sTitle = sTitle.Trim & " (" & (SliderDelay.Value / 1000).ToString("0") & "s)"
                ' The save button is offered only when the title actually changes, so selecting a
                ' row whose seconds already match does not mark the script as edited.
                If ScriptItem.SnapshotItems(iSelIdx).Title = sTitle Then
                Else
                    btnSave.Visibility = Windows.Visibility.Visible
                    btnSave.IsEnabled = True
                    ScriptItem.SnapshotItems(iSelIdx).Title = sTitle
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Any key pressed in the title or description box marks the script as editable for saving.
    ''' </summary>
    Private Sub txtDescription_KeyDown(sender As Object, e As KeyEventArgs) Handles txtDescription.KeyDown, txtTitle.KeyDown
        btnSave.Visibility = Windows.Visibility.Visible
        btnSave.IsEnabled = True
    End Sub
End Class
