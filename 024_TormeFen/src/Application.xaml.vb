Partial Class Application

End Class
