Partial Public Class logout
End Class
