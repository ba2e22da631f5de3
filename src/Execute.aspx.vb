''' <summary>
''' Runs SQL posted in txtSqlCommand against the connection named by connectionId. The text is split
''' into batches at GO lines, and the combined result text is passed to WriteFrameError.
''' </summary>
Public Class Execute
    Inherits DbAdminBase

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        RestoreSession(False, True)

        ' The id comes from the query string, else from the hidden form field; without one the
        ' page stops before touching any connection.
        sConnectionId = Request.QueryString("connectionId")
        If sConnectionId = "" Then
            sConnectionId = Request.Form("hdnConnectionId")
        End If
        If sConnectionId = "" Then
            ' --- Die Verbindung muss immer zuter angelegt werden ----
            Exit Sub
        End If
        SetConnection()
        UpdateConnectionStringDb()

        If Not Request.Form("txtSqlCommand") = "" Then
            ExecuteSql(Request.Form("txtSqlCommand"))
            ' Response.End stops the page so nothing follows the written result.
            Response.End()
        End If
    End Sub

    Private Sub ExecuteSql(ByVal sSql As String)
        Dim oManager As New DbManager(Application)

        Dim sRes As String = ""
        Dim aSql() As String
        Dim sChkSql As String

        ' A batch ends at a line that holds only GO, in any case, with CRLF or LF line ends.
        aSql = System.Text.RegularExpressions.Regex.Split(sSql, "^[ \t]*GO[ \t]*(?:\r?\n|$)", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline)

        Dim i As Integer
        For i = 0 To aSql.Length - 1
            sChkSql = aSql(i)
            ' Blank pieces, such as the one after a trailing GO, are skipped. For example, "select
            ' 1\nGO\nselect 2\nGO" runs two batches.
            If Not Trim(sChkSql) = "" Then
                sRes += oManager.ExecuteCommand(sChkSql, iConnectionType, sConnectionString)
            End If
        Next

        ' The result texts of all batches are concatenated; when every one is empty, "1" is
        ' reported instead.
        If sRes = "" Then
            sRes = "1"
        End If

        WriteFrameError(sRes)

    End Sub

End Class
