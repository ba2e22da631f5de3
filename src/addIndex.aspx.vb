''' <summary>
''' Serves the add-index page. Page_Load sets db, connectionId and table from the query string
''' before the connection calls. GetColumnSelect then lists the table's columns as option markup,
''' reading column names from a query with where 0=1, prefixing unqualified Oracle tables with the
''' db value, and skipping Oracle's rowid.
''' </summary>
Public Class addIndex
    Inherits DbAdminBase

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        RestoreSession(False, True)

        sDatabaseName = Request.QueryString("db")
        sConnectionId = Request.QueryString("connectionId")

        sTableName = Request.QueryString("table")
        SetConnection()

        UpdateConnectionStringDb()
    End Sub

    Function GetColumnSelect() As String
        Dim sSelect As String
        Dim sValue As String
        Dim iLoop As Integer
        Dim db As DbManager
        Dim sSQL As String
        Dim objDr As DataRowCollection

        If sDbName = "ORA" AndAlso sTableName.IndexOf(".") = -1 AndAlso sDatabaseName <> "" Then
            sTableName = sDatabaseName & "." & sTableName
        End If
        db = New DbManager(Application)
        sSelect = ""

        sSQL = "select * from " & db.PadColumnName(sTableName, sDbName, True) & " where 0=1"

        objDr = db.GetDataRowCollection(sSQL, sConnectionString, iConnectionType)
        For iLoop = 0 To objDr.Count - 1
            sValue = objDr(iLoop).Item("ColumnName")
            If LCase(sValue) = "rowid" And UCase(sDbName) = "ORA" Then
            Else
                sSelect &= "<option value=""" & sValue & """>" & sValue & "</option>" & vbCrLf
            End If
        Next

        Return sSelect
    End Function

End Class
