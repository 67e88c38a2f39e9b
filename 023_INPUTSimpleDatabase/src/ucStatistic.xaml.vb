''' <summary>
''' Declares the ucStatistic class and gives it no members or behaviour of its own.
''' </summary>
Public Class ucStatistic
End Class
