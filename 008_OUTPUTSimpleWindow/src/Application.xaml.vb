''' <summary>
''' Application class that declares no members of its own.
''' </summary>
Class Application

End Class
