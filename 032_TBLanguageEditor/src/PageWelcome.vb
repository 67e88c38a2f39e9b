''' <summary>
''' The welcome page cShared.PageWelcome creates; nothing navigates to it in this program.
''' </summary>
Public Class PageWelcome
    Inherits System.Windows.Controls.Page
End Class
