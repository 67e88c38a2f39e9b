''' <summary>
''' WPF application class for the program; it adds no members of its own.
''' </summary>
Public Class Application
    Inherits System.Windows.Application

End Class
