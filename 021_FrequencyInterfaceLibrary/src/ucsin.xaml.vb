''' <summary>
''' Code-behind partner of the ucSin XAML file, declaring no members of its own.
''' </summary>
Public Class ucSin

End Class
