Partial Public Class ucCliper

End Class
