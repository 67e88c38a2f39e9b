' Provides an editor control for one or several SimpleDataViewModel records and their FrequencySet
' grid. SetItems either binds a single record directly or merges several into a new record whose
' differing properties are hidden behind the Variant overlays. btnApply_Click then writes the
' merged fields whose overlay is collapsed back to every selected record, so it depends on the
' items and item fields that SetItems set. The class also handles the frequency-row editing flow,
' moves focus on Enter, sets password protection, and keeps control captions in step with the
' shared language object.
Imports FrequencyInterfaceLibrary
Imports System.ComponentModel
Imports System.Reflection
Imports INPUT___SimpleDatabase.TB.Controls.WPF
Imports System.Text
Imports System.Drawing.Imaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports TB_Language_Editor.TB
Imports TB_Language_Editor.TB.SystemMain
Imports TB_Language_Editor.TB.SystemMain.Language

Public Class ucEditor : Inherits UserControl

    ''' <summary>
    ''' One traversal request is reused by TextBlock_KeyDown, so Enter always moves focus to the
    ''' next element in tab order.
    ''' </summary>
    Dim MyNext As New System.Windows.Input.TraversalRequest(FocusNavigationDirection.Next)

    ''' <summary>
    ''' The DataGrid's new row is held here so its PropertyChanged events are received; each new row
    ''' replaces the previous one.
    ''' </summary>
    WithEvents FItem As FrequencySet
    Dim item As SimpleDataViewModel
    ''' <summary>
    ''' These are the property names whose string form differs between the selected records;
    ''' SetItems rebuilds the list on every multi-record call.
    ''' </summary>
    Dim LVariantValues As New List(Of String)

    Dim items As IList(Of SimpleDataViewModel)

    WithEvents cLanguage As SystemMain.Language.clsLanguage2011
    Public Property LanguageItem As SystemMain.Language.ILanguage
        Get
            Return cLanguage
        End Get
        Set(value As SystemMain.Language.ILanguage)
            ' CType throws if the value isn't a clsLanguage2011; captions are refreshed only when
            ' a different instance is assigned.
            If Not CType(value, SystemMain.Language.clsLanguage2011) Is cLanguage Then
                cLanguage = CType(value, SystemMain.Language.clsLanguage2011)
                RefreshLanguage()
            End If

        End Set
    End Property
    Private Sub cLanguage_LangageChanged(ByVal NewLanguage As SystemMain.Language.clsWordItems) Handles cLanguage.LanguageChanged
        RefreshLanguage()
    End Sub
    Private Sub cLanguage_ReadKeys(ByRef KeyList As List(Of String)) Handles cLanguage.ReadKeys
        ' When the language object asks for its keys, the refresh runs with auto-generation on, so
        ' missing keys can be created from the current captions.
        RefreshLanguage(True)
    End Sub
    Private Sub RefreshLanguage(Optional ByVal AutoGenerateIfNotAvailable As Boolean = False)
        If Not cLanguage Is Nothing Then
            ' Each call pairs a language key with a control; the key names are fixed strings and
            ' don't follow the control names.
            SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtFilterText", cLanguage, txtTitleBackground, AutoGenerateIfNotAvailable)
            SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtFilterFrequency", cLanguage, txtDescriptionBackground, AutoGenerateIfNotAvailable)
            SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtFilterTag", cLanguage, txtTagBackground, AutoGenerateIfNotAvailable)
            SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtSearchText", cLanguage, txtManufacturerBackground, AutoGenerateIfNotAvailable)
            SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtLoadText", cLanguage, txtUrlBackground, AutoGenerateIfNotAvailable)
            SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("dgvSimpleDatabase", cLanguage, txtProtectionHeader, AutoGenerateIfNotAvailable)
            SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtTimeDatabaseText", cLanguage, txtProtectionKeyBackground, AutoGenerateIfNotAvailable)
            SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtDatabaseItemsAllText", cLanguage, txtFrequencies, AutoGenerateIfNotAvailable)
        End If
    End Sub

    Sub SetItem(ByVal item As SimpleDataViewModel)
        Me.item = item
        Me.DataContext = item
        ' The grid binds to the record's own FrequencyItems collection, so row edits change the
        ' record in place.
        dgv1.ItemsSource = item.FrequencyItems

    End Sub

    Public Sub SetItems(ByVal items As List(Of SimpleDataViewModel))
        ' All overlays and the Apply button start hidden, so a single record or Nothing leaves
        ' only plain editing; with Nothing the current binding is kept.
        Variant1.Visibility = Windows.Visibility.Collapsed
        Variant2.Visibility = Windows.Visibility.Collapsed
        Variant3.Visibility = Windows.Visibility.Collapsed
        Variant4.Visibility = Windows.Visibility.Collapsed
        Variant5.Visibility = Windows.Visibility.Collapsed
        Variant6.Visibility = Windows.Visibility.Collapsed
        Variant7.Visibility = Windows.Visibility.Collapsed
        Variant8.Visibility = Windows.Visibility.Collapsed

        btnApply.Visibility = Windows.Visibility.Collapsed


        Me.items = items


        If Not items Is Nothing Then
            If items.Count = 1 Then

                SetItem(items(0))
            Else

                Dim NewItem As New SimpleDataViewModel

                LVariantValues.Clear()

                Dim Data As New Dictionary(Of String, String)

                ' For each property, the first record's string is stored and any later mismatch
                ' marks the name as variant once; for example, titles "A","A","B" store "A" and
                ' flag Title. An empty list reaches this branch too and yields a default record
                ' with Apply shown.
                For Each P In GetType(SimpleDataViewModel).GetProperties
                    For Each Q In items

                        Dim tmp As Object = P.GetValue(Q, Nothing)
                        Dim sTmp = TypeToString(tmp)
                        If Not Data.ContainsKey(P.Name) Then
                            Data.Add(P.Name, sTmp)
                        Else

                            If Not LVariantValues.Contains(P.Name) Then
                                If Data(P.Name) <> sTmp Then
                                    LVariantValues.Add(P.Name)
                                End If

                            End If
                        End If
                    Next
                Next


                For Each P In NewItem.GetType().GetProperties
                    If Data.ContainsKey(P.Name) Then
                        Dim tmp As Object = P.GetValue(NewItem, Nothing)
                        ' StringToType receives the new record's current value with the stored
                        ' string, and the result is written back, so the merged record shows the
                        ' first record's values even for variant fields.
                        tmp = StringToType(Data(P.Name), tmp)
                        P.SetValue(NewItem, tmp, Nothing)
                    End If
                Next

                ' From here item refers to the merged record, not to any selected one.
                SetItem(NewItem)

                Dim NonSelected As Boolean = True
                ' Each overlay that becomes visible covers a field whose values differ, and a
                ' visible overlay stops Apply from copying that field.
                If LVariantValues.Contains(NameOf(NewItem.Title)) Then
                    Variant1.Visibility = Windows.Visibility.Visible
                    NonSelected = False
                End If
                If LVariantValues.Contains(NameOf(NewItem.Description)) Then
                    Variant2.Visibility = Windows.Visibility.Visible
                    NonSelected = False
                End If
                If LVariantValues.Contains(NameOf(NewItem.Tags)) Then
                    Variant3.Visibility = Windows.Visibility.Visible
                    NonSelected = False
                End If
                If LVariantValues.Contains(NameOf(NewItem.Manufacturer)) Then
                    Variant4.Visibility = Windows.Visibility.Visible
                    NonSelected = False
                End If
                If LVariantValues.Contains(NameOf(NewItem.ManufacturerUrl)) Then
                    Variant5.Visibility = Windows.Visibility.Visible
                    NonSelected = False
                End If

                If LVariantValues.Contains(NameOf(NewItem.IsProtected)) Then
                    Variant6.Visibility = Windows.Visibility.Visible
                    NonSelected = False
                End If
                If LVariantValues.Contains(NameOf(NewItem.IsProtected)) Then
                    item.IsProtected = True
                    NonSelected = False
                End If
                If LVariantValues.Contains(NameOf(NewItem.ProtectionFrequencyKey)) Then
                    Variant8.Visibility = Windows.Visibility.Visible
                    NonSelected = False
                End If
                ' Variant7 is shown whenever the merged record ends up protected.
                If item.IsProtected Then
                    Variant7.Visibility = Windows.Visibility.Visible
                End If
                btnApply.Visibility = Windows.Visibility.Visible
            End If
        End If

    End Sub

    Private Sub btnApply_Click(sender As Object, e As RoutedEventArgs) Handles btnApply.Click
        ' A field is copied only when its overlay is collapsed, meaning the values were equal or
        ' the user clicked the overlay away; frequency rows are never copied.
        For Each Q In items
            If Variant1.Visibility = Windows.Visibility.Collapsed Then Q.Title = item.Title
            If Variant2.Visibility = Windows.Visibility.Collapsed Then Q.Description = item.Description
            If Variant3.Visibility = Windows.Visibility.Collapsed Then Q.Tags = item.Tags
            If Variant4.Visibility = Windows.Visibility.Collapsed Then Q.Manufacturer = item.Manufacturer
            If Variant5.Visibility = Windows.Visibility.Collapsed Then Q.ManufacturerUrl = item.ManufacturerUrl
            If Variant6.Visibility = Windows.Visibility.Collapsed Then Q.IsProtected = item.IsProtected
            If Variant8.Visibility = Windows.Visibility.Collapsed Then Q.ProtectionFrequencyKey = item.ProtectionFrequencyKey
        Next

    End Sub

    Private Sub Item_MouseDown(sender As Object, e As MouseButtonEventArgs)

    End Sub

    Private Sub TextBlock_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim k As UIElement = CType(sender, UIElement)
            ' Enter is turned into a Tab-like move, so a value is confirmed by moving to the next
            ' field.
            k.MoveFocus(MyNext)
        End If
    End Sub

    Private Sub dgv1_InitializingNewItem(sender As Object, e As InitializingNewItemEventArgs) Handles dgv1.InitializingNewItem
        ' Rows the DataGrid creates itself start in editing mode and are tracked so that leaving
        ' edit mode can commit them.
        FItem = CType(e.NewItem, FrequencySet)
        FItem.IsEditing = True
    End Sub

    Private Sub FItem_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles FItem.PropertyChanged
        If e.PropertyName = NameOf(FItem.IsEditing) Then
            ' When the row's own IsEditing turns false, the grid row edit is committed, so the
            ' grid and the item's flag stay in step.
            If Not FItem.IsEditing Then
                dgv1.CommitEdit(DataGridEditingUnit.Row, True)
            End If
        End If
    End Sub


    Private Sub dgv1_RowEditEnding(sender As Object, e As DataGridRowEditEndingEventArgs) Handles dgv1.RowEditEnding
        If e.EditAction = DataGridEditAction.Commit Then
            ' The layout update is queued on the dispatcher so that it runs after the commit has
            ' finished and the row shows its committed values.
            dgv1.Dispatcher.BeginInvoke(New Action(Sub()
                                                       If Not e.Row Is Nothing Then

                                                           e.Row.UpdateLayout()
                                                       End If
                                                   End Sub))
        End If
    End Sub

    Private Sub btnAddNewFrequency_Click(sender As Object, e As RoutedEventArgs)

        Try
            Dim NewItem As New FrequencySet

            ' The row is added to the bound collection and scrolled into view. IsEditing is set
            ' later through the dispatcher, once the grid has generated the row; this item is not
            ' tracked through FItem.
            item.FrequencyItems.Add(NewItem)
            dgv1.ScrollIntoView(NewItem)
            Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                     NewItem.IsEditing = True
                                                 End Sub))

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub


    Private Sub Variant_Click(sender As Object, e As MouseButtonEventArgs)
        btnApply.Visibility = Windows.Visibility.Visible
        ' Clicking an overlay hides it, so the shared value under it will be applied to all
        ' records, and Apply is shown.
        CType(sender, Grid).Visibility = Windows.Visibility.Collapsed


    End Sub
#Region "Frequency protection"
    Private Sub chkIsProtected_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkIsProtected.Checked

    End Sub

    Private Sub chkIsProtected_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkIsProtected.Unchecked

    End Sub

    Private Sub chkIsProtected_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkIsProtected.Click
        ' Click runs after the box has toggled, so IsChecked already holds the user's new choice.
        If chkIsProtected.IsChecked.Value Then
            Try
                Dim P As String = InputBox("Type any password to protect this frequency. Leave blank for no password:")

                ' The key stored is the Base64 of the reversed UTF-8 bytes; "ab" gives bytes 61
                ' 62, reversed 62 61, stored as "YmE=". A blank entry stores an empty key.
                Dim PByte As Byte() = System.Text.Encoding.UTF8.GetBytes(P)
                System.Array.Reverse(PByte)
                Dim PText As String = Convert.ToBase64String(PByte)
                item.ProtectionFrequencyKey = PText
            Catch ex As Exception

            End Try
            ' Protection is switched on even if the key step threw.
            item.IsProtected = True
        Else
            Dim IsCorrectPassord As Boolean = False
            ' With an empty key, protection is removed without a prompt.
            If Len(item.ProtectionFrequencyKey) > 0 Then
                Try
                    Dim P As String = InputBox("Type the password to unprotect frequency:")
                    ' The stored key is decoded in reverse order of the steps above and compared
                    ' with the typed text; a decode error leaves the check false.
                    Dim PByte As Byte() = Convert.FromBase64String(item.ProtectionFrequencyKey)
                    System.Array.Reverse(PByte)
                    Dim PText As String = System.Text.Encoding.UTF8.GetString(PByte)
                    If PText = P Then
                        IsCorrectPassord = True
                    End If
                Catch ex As Exception

                End Try
            Else
                IsCorrectPassord = True
            End If
            If IsCorrectPassord Then
                item.IsProtected = False
                item.ProtectionFrequencyKey = ""
            Else
                ' A wrong password or a failed decode ticks the box again, so the record stays
                ' protected.
                chkIsProtected.IsChecked = True
            End If
        End If


    End Sub

#End Region

    Private Sub ucEditor_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' On load, the control adopts the shared language object from clsSimpleDatabase when it
        ' holds a different one.
        If Not LanguageItem Is clsSimpleDatabase.LanguageItem Then LanguageItem = clsSimpleDatabase.LanguageItem

    End Sub

End Class
