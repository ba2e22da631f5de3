Imports System.Text

Public Class addUser
    Inherits DbAdminBase

    ''' <summary>
    ''' The db and connectionId query values are assigned before SetConnection and
    ''' UpdateConnectionStringDb run.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        RestoreSession(False, True)

        sDatabaseName = Request.QueryString("db")
        sConnectionId = Request.QueryString("connectionId")
        SetConnection()
        UpdateConnectionStringDb()
    End Sub

    ''' <summary>
    ''' GetLoginSelect returns the server's login names as option markup. It returns an empty string
    ''' when there is no connection id or connection string, or when sDbName does not begin with
    ''' SQL.
    ''' </summary>
    Function GetLoginSelect() As String
        Dim strSelect As StringBuilder
        Dim sValue As String
        Dim iLoop As Long
        Dim db As DbManager
        Dim objDt As DataTable
        Dim objDv As DataView
        Dim sSQL As String

        If Trim(sConnectionId) = "" Or sConnectionString = "" Then Return ""

        strSelect = New StringBuilder
        sSQL = ""
        If Left(sDbName, 3) = "SQL" Then
            ' Names starting with ## and the sa login are excluded, and the results are ordered by
            ' name.
            sSQL = "SELECT name FROM master.dbo.syslogins where substring(name,1,2) <> '##' and name <> 'sa' order by name"
        End If
        ' A non-SQL database type leaves sSQL empty and ends here.
        If sSQL = "" Then Return ""

        db = New DbManager(Application)
        objDt = db.GetTable(sSQL, sConnectionString, iConnectionType)
        objDv = New DataView(objDt)

        For iLoop = 0 To objDv.Count - 1
            sValue = objDv(iLoop).Item("name") & ""
            strSelect.Append("<option value=""" & sValue & """>" & sValue & "</option>" & vbCrLf)
        Next
        objDv.Dispose()
        objDt.Dispose()
        Return strSelect.ToString
    End Function

End Class
