Option Strict On
Option Explicit On

Partial Public Class DbAdmin_design
End Class
