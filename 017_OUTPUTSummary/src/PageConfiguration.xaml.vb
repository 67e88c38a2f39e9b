' Provides a settings page for the output summary: the default printer, whether to prompt for a
' printer, a company title and description, and two company logos. On load, the page restores the
' stored values, shows any existing logos and applies language texts to its controls. Printer
' enumeration is deferred to a one-shot timer tick, and the printer combo stays disabled with a
' wait cursor until that tick runs. Printer choice and the prompt flag are stored as soon as they
' change, while the title, description and logos are written only by Save.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports TB_Language_Editor.TB.SystemMain.Language

Public Class PageConfiguration

    ''' <summary>
    ''' This timer works as a one-shot: its first tick stops it, so the printers are loaded only
    ''' once.
    ''' </summary>
    Private WithEvents TmrLoad As New DispatcherTimer

    Private Sub PageConfiguration_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        TmrLoad.Interval = TimeSpan.FromMilliseconds(250)
        TmrLoad.Start()

        cmbPrinter.Cursor = Cursors.Wait
        cmbPrinter.IsEnabled = False


        ' If the restore leaves sTemp unchanged, the checkbox starts checked.
        Dim sTemp As String = "1"
        Call TryToRestoreSetting("PromptForPrinter", sTemp)

        ' Any stored value other than exactly "1" leaves the checkbox unchecked.
        chkPromptForPrinter.IsChecked = (sTemp = "1")



        Call TryToRestoreSetting("CompanyTitle", txtCompanyTitle.Text, True)
        Call TryToRestoreSetting("CompanyDescription", txtCompanyDescription.Text, True)

        ' Save writes the logos to these fixed paths and reads nothing else, so they must be set
        ' here before Save can run.
        fiCompanyLogo1 = New FileInfo(TB.SystemMain.modSystem.DocumentPath & "CompanyLogo1.png")
        fiCompanyLogo2 = New FileInfo(TB.SystemMain.modSystem.DocumentPath & "CompanyLogo2.png")

        If fiCompanyLogo1.Exists Then Icon1.Source = TB.Imaging.WPF.modImaging.LoadImageWithoutLock(fiCompanyLogo1)
        If fiCompanyLogo2.Exists Then Icon2.Source = TB.Imaging.WPF.modImaging.LoadImageWithoutLock(fiCompanyLogo2)

        '!! Sprache laden 
        cLanguage = clsOutputSummary.LanguageItem
        clsLanguageControlHelper.SetLanguageToControls("txtSave", cLanguage, txtSave, True)
        clsLanguageControlHelper.SetLanguageToControls("txtCancel", cLanguage, txtCancel, True)
        clsLanguageControlHelper.SetLanguageToControls("txtPrinterCaption", cLanguage, txtPrinterCaption, True)
        clsLanguageControlHelper.SetLanguageToControls("chkPromptForPrinter", cLanguage, chkPromptForPrinter, True)
        clsLanguageControlHelper.SetLanguageToControls("txtLogoLeftCaption", cLanguage, txtLogoLeftCaption, True)
        clsLanguageControlHelper.SetLanguageToControls("txtLogoRightCaption", cLanguage, txtLogoRightCaption, True)
        clsLanguageControlHelper.SetLanguageToControls("txtCompanyTitleCaption", cLanguage, txtCompanyTitleCaption, True)
        clsLanguageControlHelper.SetLanguageToControls("txtCompanyDescriptionCaption", cLanguage, txtCompanyDescriptionCaption, True)


    End Sub

    Private Sub TmrLoad_Tick(sender As Object, e As EventArgs) Handles TmrLoad.Tick

        ' The timer is stopped first so the printer list is built only on the first tick.
        TmrLoad.Stop()

        UpdatePrinters()

        cmbPrinter.Cursor = Nothing
        cmbPrinter.IsEnabled = True

    End Sub

    Private Sub UpdatePrinters()

        Dim col As New List(Of String)
        Dim sSelected As String = ""

        Call TryToRestoreSetting("DefaultPrinter", sSelected)


        For Each item As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            col.Add(item)
        Next

        cmbPrinter.ItemsSource = col

        ' An empty value means no printer was stored, and the combo box is left with no selection;
        ' a stored name that is not in the installed list also leaves it unselected.
        If Not String.IsNullOrEmpty(sSelected) Then
            Try
                cmbPrinter.SelectedItem = sSelected
            Catch ex As Exception

            End Try
        End If

    End Sub


    Private Sub cmbPrinter_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles cmbPrinter.SelectionChanged
        ' The guard skips the event raised while no item is selected. The choice is stored right
        ' away, so Cancel does not undo it.
        If cmbPrinter.SelectedItem IsNot Nothing Then Call StoreSetting("DefaultPrinter", CStr(cmbPrinter.SelectedItem))
    End Sub

    ''' <summary>
    ''' Both Checked and Unchecked are routed here, so every toggle is stored at once as "1" or "0".
    ''' </summary>
    Private Sub chkPromptForPrinter_Checked(sender As Object, e As RoutedEventArgs) Handles chkPromptForPrinter.Checked, chkPromptForPrinter.Unchecked

        If chkPromptForPrinter.IsChecked Then
            Call StoreSetting("PromptForPrinter", "1")
        Else
            Call StoreSetting("PromptForPrinter", "0")
        End If

    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie nach dem InitializeComponent()-Aufruf alle weiteren Initialisierungen hinzu.
        cmbPrinter.Items.Clear()

        dlg = New Forms.OpenFileDialog
        dlg.Filter = "Images|*.bmp;*.png;*.jpg"
        dlg.FilterIndex = 0
    End Sub

    Dim dlg As Forms.OpenFileDialog
    ''' <summary>
    ''' These stay Nothing until the user picks a file, and Nothing tells Save to keep the existing
    ''' logo.
    ''' </summary>
    Private fiIcon1 As FileInfo = Nothing
    Private fiIcon2 As FileInfo = Nothing

    Private fiCompanyLogo1 As FileInfo
    Private fiCompanyLogo2 As FileInfo

    Private cLanguage As clsLanguage2011

    ''' <summary>
    ''' Only the preview changes here; the file is copied to the logo path on Save.
    ''' </summary>
    Private Sub btnChangeIconLeft_Click(sender As Object, e As RoutedEventArgs) Handles btnChangeIconLeft.Click
        If dlg.ShowDialog = Forms.DialogResult.OK Then
            fiIcon1 = New FileInfo(dlg.FileName)
            Icon1.Source = TB.Imaging.WPF.modImaging.LoadImageWithoutLock(fiIcon1)
        End If
    End Sub

    Private Sub btnChangeIconRight_Click(sender As Object, e As RoutedEventArgs) Handles btnChangeIconRight.Click
        If dlg.ShowDialog = Forms.DialogResult.OK Then
            fiIcon2 = New FileInfo(dlg.FileName)
            Icon2.Source = TB.Imaging.WPF.modImaging.LoadImageWithoutLock(fiIcon2)
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Leaving here drops unsaved title, description and logo changes, but the printer settings
        ' were already stored.
        MainWindow.NavService.Navigate(Nothing)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click

        ' A failure skips the remaining steps, is shown to the user, and the page stays open.
        Try
            If fiIcon1 IsNot Nothing Then
                ' The picked image is re-encoded as PNG over the fixed logo path, so a chosen
                ' photo.jpg ends up as CompanyLogo1.png.
                Using bmp As Drawing.Image = TB.Imaging.modImaging.LoadBitmapWithoutLock(fiIcon1.FullName, True)
                    bmp.Save(fiCompanyLogo1.FullName, Drawing.Imaging.ImageFormat.Png)
                End Using
            End If
            If fiIcon2 IsNot Nothing Then
                Using bmp As Drawing.Image = TB.Imaging.modImaging.LoadBitmapWithoutLock(fiIcon2.FullName, True)
                    bmp.Save(fiCompanyLogo2.FullName, Drawing.Imaging.ImageFormat.Png)
                End Using
            End If


            ' These run only if both logo copies succeeded, because a failure jumps straight to
            ' the Catch.
            Call StoreSetting("CompanyTitle", txtCompanyTitle.Text, True)
            Call StoreSetting("CompanyDescription", txtCompanyDescription.Text, True)

        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return
        End Try

        ' Navigation happens only after every save step succeeded, because the Catch returns
        ' before this line.
        MainWindow.NavService.Navigate(Nothing)
    End Sub

End Class
