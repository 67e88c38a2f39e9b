''' <summary>
''' Holds no handlers; startup comes from StartupUri in App.xaml.
''' </summary>
Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.

End Class
