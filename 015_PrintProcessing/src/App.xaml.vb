Imports System.Windows

''' <summary>
''' Startup opens MainWindow, as set by StartupUri in App.xaml.
''' </summary>
Public Class Application

' Application Events like Startup, Exit, Activated are available here

End Class
