' Code-behind for the AppIcon control, which adds no members.
Namespace OUTPUT___MainGUI.Controls
Public Class AppIcon

End Class
End Namespace
