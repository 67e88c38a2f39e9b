''' <summary>
''' Code-behind for the WPF application class, with no members of its own.
''' </summary>
Class Application

End Class
