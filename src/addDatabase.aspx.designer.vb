Partial Public Class addDatabase
End Class
