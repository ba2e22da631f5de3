Option Strict On
Option Explicit On

Partial Public Class viewUser
End Class
