' Defines what a terminal plugin supplies to its host: a title, WPF content, a toolbar tab, an
' icon, file-based settings and an index.
Imports System.IO

Public Interface ITerminalBase
    ReadOnly Property PluginTitle As String
    ReadOnly Property Grid As System.Windows.Controls.Grid
    ReadOnly Property PublicToolbar As System.Windows.Controls.TabItem
    ReadOnly Property Icon As System.Windows.Media.ImageSource
    Sub LoadSetting(fi As FileInfo)
    Sub SaveSetting(fi As FileInfo)
    Property PluginIndex As Integer
End Interface
