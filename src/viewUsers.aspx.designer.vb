Option Strict On
Option Explicit On

Partial Public Class viewUsers
End Class
