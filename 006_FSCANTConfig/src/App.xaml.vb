''' <summary>
''' Empty application class that adds no members or startup logic.
''' </summary>
Public Class Application
End Class
