''' <summary>
''' Loads the session and applies the query connectionId before SetConnection, without any database
''' selection.
''' </summary>
Public Class addLogin
    Inherits DbAdminBase

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        RestoreSession(False, True)
        sConnectionId = Request.QueryString("connectionId")
        SetConnection()
    End Sub

End Class
