' Declares the WaitingCircle control class under Controls with no added members.
Namespace Controls
Public Class WaitingCircle

End Class
End Namespace
