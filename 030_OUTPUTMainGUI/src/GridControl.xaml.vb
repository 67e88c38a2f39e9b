' A grid-based control that fulfils the IButton contract. Its members are mostly plain
' auto-properties, and ResetValue does nothing. Only UpdateLayoutSize changes anything: it sets
' LayoutRoot's margin according to the available width.
Imports System.Windows.Media
Imports TB.Controls.modControls
Imports MAINInterface.TB.Projects.PluginManager
Imports MAINInterface.TB.Interfaces
Imports TB_Language_Editor.TB.SystemMain.Language
Imports OUTPUT___MainGUI.Interfaces

Public Class GridControl
    Implements IButton
    Public Property TextUntranslated As String Implements IButton.TextUntranslated
    Public Property GroupName As String Implements IButton.GroupName
    Public Property Color As Color Implements IButton.Color
    Public Property GuiInfoObject As clsGuiInfo Implements IButton.GuiInfoObject
    Public Property LanguageObject As clsLanguage2011 Implements IButton.LanguageObject
    Public Property AdminEdit As Boolean Implements IButton.AdminEdit
    Sub ResetValue() Implements IButton.ResetValue
    End Sub
    Public Property FavoriteSelected As Boolean Implements IButton.FavoriteSelected

    ''' <summary>
    ''' This is private and reachable only through IButton. For example, a width of 1000 fails "&lt;
    ''' 900" but passes "&lt; 1100", which gives top 6 and bottom 8. From 1100 upward the margin is
    ''' always 2,8,2,16, because the last two branches are identical.
    ''' </summary>
    Private Sub UpdateLayoutSize(Wi As Double) Implements IButton.UpdateLayoutSize
        Select Case Wi
            Case Is < 900
                LayoutRoot.Margin = New System.Windows.Thickness(2, 2, 2, 4)
            Case Is < 1100
                LayoutRoot.Margin = New System.Windows.Thickness(2, 6, 2, 8)
            Case Is < 1500
                LayoutRoot.Margin = New System.Windows.Thickness(2, 8, 2, 16)
            Case Else
                LayoutRoot.Margin = New System.Windows.Thickness(2, 8, 2, 16)

        End Select

    End Sub
End Class
