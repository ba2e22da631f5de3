Option Strict On
Option Explicit On

Partial Public Class Execute
End Class
