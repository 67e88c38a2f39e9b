''' <summary>
''' An empty form class that declares no members or behavior of its own.
''' </summary>
Public Class Form1

End Class
