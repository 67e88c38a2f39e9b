''' <summary>
''' Declares the window class, with no members of its own in this code-behind.
''' </summary>
Public Class WndRemoteDebug

End Class
