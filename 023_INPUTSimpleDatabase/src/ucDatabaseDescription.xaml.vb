''' <summary>
''' Declares the class without any code-behind logic of its own.
''' </summary>
Public Class ucDatabaseDescription

End Class
