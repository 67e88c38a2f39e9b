Partial Public Class ucTreeview

End Class
