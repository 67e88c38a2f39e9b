' Backs a WPF page that edits the shared detail record shown in ucUserDetails1. It tracks unsaved
' edits, asks before navigation leaves them behind, and saves or prints on request. Loaded binds
' the record, repairs an implausible birthday, hooks the shared photo-change event and the
' navigation service, and applies translated texts. Key presses, DataChanged and photo-change
' requests all enable btnSave. Save and Back clear it before going back, so only other navigations
' reach the confirmation prompt in Navi_Navigating.
Imports INPUT___CameraCapture_WPF
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports System.Windows.Threading
Imports TormeFen.TB

''' <summary>
''' Edits cStatic.UserItemForDetailPage through data binding. The only unsaved-changes flag is
''' whether btnSave is enabled; an address taken over on the search page reaches it through
''' AddressTakenOver.
''' </summary>
Public Class PageUserDetails
  ''' <summary>
  ''' Declared WithEvents so that Navi_Navigating follows whichever NavigationService is assigned
  ''' here; setting it to Nothing unhooks that handler.
  ''' </summary>
  Private WithEvents Navi As System.Windows.Navigation.NavigationService
  Dim cPrint As New PrintProcessing.clsPrint
  ''' <summary>
  ''' English fallback for the confirmation prompt, replaced by a translated text in Loaded when a
  ''' language is loaded.
  ''' </summary>
  Dim MsgBoxProceedWithoutSavingData As String = "Data not saved. Proceed without saving data?"
  ''' <summary>
  ''' Set from outside the page and read only once, in Loaded, which resets it to False.
  ''' </summary>
  Friend Shared AddressTakenOver As Boolean

  Private Sub PageUserDetails_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Try


      ucUserDetails1.DataContext = cStatic.UserItemForDetailPage

      ' Age of the stored birthday as a span up to now.
      Dim t = DateTime.Now.Subtract(cStatic.UserItemForDetailPage.Birthday)
      '1 Jahr = mind 365 Tage
      If Math.Floor(t.TotalDays) > 73000 Then cStatic.UserItemForDetailPage.Birthday = New DateTime(1980, 1, 1)

      ' Taking the navigation service from cStatic is what lets the Navigating guard below react
      ' to navigations started anywhere.
      Navi = cStatic.NavigationService
      ' The constructor already subscribed, and Loaded can run again after Unloaded removed the
      ' handler. Removing before adding keeps exactly one subscription in both cases.
      RemoveHandler cStatic.LoadEventHelper.PhotoChangedRequest, AddressOf LoadEventHelper_PhotoChangedRequest
      AddHandler cStatic.LoadEventHelper.PhotoChangedRequest, AddressOf LoadEventHelper_PhotoChangedRequest

      If cStatic.Language IsNot Nothing Then
        ' Each control gets its text from the language key in the first argument; btnBack uses the
        ' key "btnCancel".
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("btnCancel", cStatic.Language, btnBack, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("btnSave", cStatic.Language, btnSave, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("btnSearch", cStatic.Language, btnSearchOnline, True)

        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtSex0", cStatic.Language, ucUserDetails1.txtSex0, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtSex1", cStatic.Language, ucUserDetails1.txtSex1, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtSex2", cStatic.Language, ucUserDetails1.txtSex2, True)

        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtFirstName", cStatic.Language, ucUserDetails1.txtFirstName, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtLastName", cStatic.Language, ucUserDetails1.txtLastName, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtSex", cStatic.Language, ucUserDetails1.txtSex, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtBirthday", cStatic.Language, ucUserDetails1.txtBirthday, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtCompany", cStatic.Language, ucUserDetails1.txtCompany, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtPhone", cStatic.Language, ucUserDetails1.txtPhone, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtEmail", cStatic.Language, ucUserDetails1.txtEmail, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtWebsite", cStatic.Language, ucUserDetails1.txtWebsite, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtStreet", cStatic.Language, ucUserDetails1.txtStreet, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtStreetNumber", cStatic.Language, ucUserDetails1.txtStreetNumber, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtArea", cStatic.Language, ucUserDetails1.txtArea, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtZip", cStatic.Language, ucUserDetails1.txtZip, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtCity", cStatic.Language, ucUserDetails1.txtCity, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtCountry", cStatic.Language, ucUserDetails1.txtCountry, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtNote", cStatic.Language, ucUserDetails1.txtNote, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("txtActive", cStatic.Language, ucUserDetails1.txtActive, True)
        TB_Language_Editor.TB.SystemMain.Language.clsLanguageControlHelper.SetLanguageToControls("chkTakeCamPhoto", cStatic.Language, ucUserDetails1.chkTakeCamPhoto, True)

        ' Supplies the prompt text used later by Navi_Navigating when unsaved changes would be
        ' lost.
        cStatic.Language.GetWord("MsgBoxProceedWithoutSavingData", MsgBoxProceedWithoutSavingData, True)


      End If


      ' This comes after the record is bound, so a freshly opened record starts as unchanged,
      ' while an address taken over on the search page counts as an edit.
      btnSave.IsEnabled = AddressTakenOver
      AddressTakenOver = False

    Catch ex As Exception
      ' A failure while loading is shown in the first-name box and its tooltip instead of a
      ' dialog.
      ucUserDetails1.txtFirstName.Text = "#Error [67111]" & vbCrLf & ex.Message
      ToolTipService.SetToolTip(ucUserDetails1.txtFirstName, ucUserDetails1.txtFirstName.Text)
    End Try

  End Sub

  Private Sub PageUserDetails_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
    ' Unhooks Navi_Navigating so that navigations after the page is gone no longer prompt or
    ' dispose.
    Navi = Nothing
    RemoveHandler cStatic.LoadEventHelper.PhotoChangedRequest, AddressOf LoadEventHelper_PhotoChangedRequest
  End Sub

  Private Sub EnableSave()
    Try
      btnSave.IsEnabled = True
    Catch ex As Exception

    End Try
  End Sub
  ''' <summary>
  ''' Subscribes before the first Loaded; Loaded then replaces this subscription rather than adding
  ''' a second one.
  ''' </summary>
  Sub New()


    InitializeComponent()
    AddHandler cStatic.LoadEventHelper.PhotoChangedRequest, AddressOf LoadEventHelper_PhotoChangedRequest

  End Sub

  Private Sub LoadEventHelper_PhotoChangedRequest()
    EnableSave()
  End Sub

  ''' <summary>
  ''' Any navigation while the page is loaded passes through here. Save and Back disable btnSave
  ''' first, so only other routes, such as the online search, can show the prompt.
  ''' </summary>
  Private Sub Navi_Navigating(sender As Object, e As NavigatingCancelEventArgs) Handles Navi.Navigating
    Try
      If btnSave.IsEnabled Then
        ' The flag is cleared before the dialog and restored only on Cancel, so OK lets the
        ' navigation proceed with the edits discarded.
        btnSave.IsEnabled = False
        Dim r = MessageBox.Show(MsgBoxProceedWithoutSavingData, "", MessageBoxButton.OKCancel)
        If r = MessageBoxResult.Cancel Then
          e.Cancel = True
          btnSave.IsEnabled = True
          Exit Sub
        End If
      End If
      ' Navigating to content other than the edited record releases the user control's resources;
      ' a Cancel above returns early and skips this.
      If e.Content IsNot cStatic.UserItemForDetailPage Then
        DisposeAll()
      End If
    Catch ex As Exception
    End Try
  End Sub
  Private Sub DisposeAll()
    ' Errors during disposal are ignored so that navigation is never blocked by them.
    On Error Resume Next
    ucUserDetails1.DisposeAll()


  End Sub

  Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
    ' Clearing btnSave after saving lets GoBack pass the Navigating guard without a prompt.
    cStatic.Database.Save(cStatic.UserItemForDetailPage)
    btnSave.IsEnabled = False
    cStatic.NavigationService.GoBack()

  End Sub

  Private Sub ScrollViewer1_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles ScrollViewer1.PreviewKeyDown
    ' Any key pressed inside the scroll viewer, including keys that only move focus, marks the
    ' page as changed.
    btnSave.IsEnabled = True
  End Sub

  Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
    btnSave.IsEnabled = False
    cStatic.NavigationService.GoBack()
  End Sub

  Private Sub btnSearchOnline_Click(sender As Object, e As RoutedEventArgs) Handles btnSearchOnline.Click
    ' If edits are pending, this navigation triggers the unsaved-data prompt before the search
    ' page opens.
    cStatic.NavigationService.Navigate(MAINInterface.TB.Web.WPF.modWeb.GetNavigationUri("PageSearchUserOnline.xaml"))
  End Sub

  Private Sub ucUserDetails1_DataChanged() Handles ucUserDetails1.DataChanged
    btnSave.IsEnabled = True
  End Sub

  Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click
    ' Prints the scroll viewer that holds the whole details form.
    cPrint.PrintControl(ScrollViewer1)

  End Sub
End Class
