' Empty class with no members or logic of its own here.
Namespace OUTPUT___MainGUI.Controls
Public Class WaitingCircle

End Class
End Namespace
