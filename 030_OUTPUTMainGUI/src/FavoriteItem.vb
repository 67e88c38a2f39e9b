' Holds a favorite as a button whose untranslated text is its key. SetFromKey creates a new
' CheckBoxButton carrying the key, and Key reads it back, returning "" when no button exists yet.
Imports OUTPUT___MainGUI.Interfaces

Public Class FavoriteItem
    Public Ctl As OUTPUT___MainGUI.Interfaces.IButton
    Public Sub SetFromKey(K As String)
        Ctl = New OUTPUT___MainGUI.Controls.CheckBoxButton
        Ctl.TextUntranslated = K

    End Sub
    Public ReadOnly Property Key As String
        Get
            If Ctl Is Nothing Then
                Return ""
            Else
                Return Ctl.TextUntranslated
            End If
        End Get
    End Property

End Class
