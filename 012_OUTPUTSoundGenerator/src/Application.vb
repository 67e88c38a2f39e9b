' Declares an application class that carries no members or behaviour of its own.
Imports System.Windows

Public Class Application
End Class
