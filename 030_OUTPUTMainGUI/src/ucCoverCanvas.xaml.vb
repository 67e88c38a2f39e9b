' Shows a cover panel with a translated title and an image for a key. SetTitle stores the key,
' refreshes the title, and loads the first matching PNG from the plugins\Images folder under
' AppPath. UpdateTitle looks up the title through the shared cStatic language and falls back to
' showing the raw key as a tooltip. Language events queue UpdateTitle on the grid's dispatcher.
' The ReadKeys event also sets a flag that the next lookup passes to GetWord and then clears.
Imports TB_Language_Editor.TB.SystemMain.Language
Imports System.Windows.Interop
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ucCoverCanvas
    Inherits System.Windows.Controls.UserControl
    Private WithEvents cLanguage As clsLanguage2011
    Private WithEvents cStatic As Global.cStatic
    Public Sub New()
        ' Dieser Aufruf ist für Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub
    Dim Key As String = ""
    Public Sub SetTitle(Key As String)

        Me.Key = Key
        UpdateTitle()

        ' Only the part of the key before "(" is used as the file name prefix; for example, "Pump
        ' (2)" gives "Pump " with its trailing space, so the search pattern is "Pump *.png".
        Dim BP As String = TB.SystemMain.modSystem.AppPath & "plugins\Images\"
        Dim IP As String = ""
        Dim S = Key
        If S.Contains("(") Then
            S = S.Substring(0, S.IndexOf("("))
        End If
        Dim FN As New List(Of String)
        If IO.Directory.Exists(BP) Then
            FN = New List(Of String)(My.Computer.FileSystem.GetFiles(BP, FileIO.SearchOption.SearchTopLevelOnly, S & "*.png"))
        End If
        ' The first file returned by GetFiles is used, and the image is cleared when the folder is
        ' missing or nothing matches.
        If FN.Count > 0 Then
            IP = FN(0)
            If IO.File.Exists(IP) Then
                img1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri(IP, UriKind.Absolute))
            Else
                img1.Source = Nothing
            End If
        Else
            img1.Source = Nothing
        End If

    End Sub
    Private Sub UpdateTitle()

        Dim sTitle As String = ""
        Try
            ' Fetching the shared instances on each call re-attaches the WithEvents handlers to
            ' whatever cStatic and language objects are current.
            cStatic = OUTPUT___MainGUI.clsMainGui.cStatic
            cLanguage = cStatic.Language

            If cLanguage IsNot Nothing Then

                ' The lookup key is prefixed with the fixed path "OUTPUT -
                ' MainGUI:clsMainGui:ucCoverCanvas:". A failed lookup, or any exception above,
                ' leaves sTitle empty.
                If cStatic.Language.GetWord("OUTPUT - MainGUI:clsMainGui:ucCoverCanvas:" & Key, sTitle, _ReadKeys) = False Then
                    sTitle = ""
                End If
            End If
        Catch ex As Exception
            sTitle = ""
        End Try
        If String.IsNullOrEmpty(sTitle) = False Then
            txtTitle.Text = sTitle
            ToolTipService.SetToolTip(txtTitle, Nothing)
        Else
            ' Without a translation the text becomes a single space, and the raw key is shown only
            ' as a tooltip.
            txtTitle.Text = " "
            ToolTipService.SetToolTip(txtTitle, Key)
        End If
        Me.DestinationGrid_ucCoverCanvas.Tag = sTitle
        ' The flag is cleared after one lookup, so only the next UpdateTitle passes true to
        ' GetWord.
        _ReadKeys = False

    End Sub

    Private Sub cLanguage_LanguageChanged(NewLanguage As clsWordItems) Handles cLanguage.LanguageChanged
        ' BeginInvoke queues the refresh on the grid's dispatcher instead of running it inside the
        ' event handler.
        DestinationGrid_ucCoverCanvas.Dispatcher.BeginInvoke((Sub()

                                                                  UpdateTitle()

                                                              End Sub))
    End Sub

    Private _ReadKeys As Boolean = False
    ''' <summary>
    ''' KeyList is not touched here; the handler only sets the flag that the queued UpdateTitle
    ''' passes on to GetWord.
    ''' </summary>
    Private Sub cLanguage_ReadKeys(ByRef KeyList As List(Of String)) Handles cLanguage.ReadKeys
        _ReadKeys = True
        DestinationGrid_ucCoverCanvas.Dispatcher.BeginInvoke((Sub()

                                                                  UpdateTitle()

                                                              End Sub))
    End Sub

    Private Sub cStatic_LanguageClassChanged(NewLanguage As clsLanguage2011) Handles cStatic.LanguageClassChanged
        ' Reassigning the WithEvents field moves the LanguageChanged and ReadKeys handlers to the
        ' new language object.
        Me.cLanguage = cStatic.Language
        DestinationGrid_ucCoverCanvas.Dispatcher.BeginInvoke((Sub()

                                                                  UpdateTitle()

                                                              End Sub))
    End Sub
End Class
