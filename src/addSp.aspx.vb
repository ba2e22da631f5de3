''' <summary>
''' Sets the database and connection from the query string, then calls SetConnection followed by
''' UpdateConnectionStringDb.
''' </summary>
Public Class addSp
    Inherits DbAdminBase

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        RestoreSession(False, True)

        sDatabaseName = Request.QueryString("db")
        sConnectionId = Request.QueryString("connectionId")
        SetConnection()
        UpdateConnectionStringDb()
    End Sub

End Class
