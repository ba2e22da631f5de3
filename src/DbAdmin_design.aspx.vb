''' <summary>
''' Page that only restores the session on load, passing True and False.
''' </summary>
Public Class DbAdmin_design
    Inherits RpBase

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(True, False)
    End Sub

End Class
