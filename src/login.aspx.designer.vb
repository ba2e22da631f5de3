Partial Public Class login
End Class
