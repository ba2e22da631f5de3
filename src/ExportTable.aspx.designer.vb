Partial Public Class ExportTable
End Class
