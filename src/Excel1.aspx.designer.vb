Option Strict On
Option Explicit On

Partial Public Class Excel1
End Class
