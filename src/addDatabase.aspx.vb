''' <summary>
''' On load, restores the session, takes connectionId from the query string and calls SetConnection.
''' </summary>
Public Class addDatabase
    Inherits DbAdminBase

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        RestoreSession(False, True)

        sConnectionId = Request.QueryString("connectionId")

        SetConnection()

    End Sub

End Class
