Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class viewRole
    Inherits DbAdminBase

    ''' <summary>
    ''' Role name from the "role" query string. When it is empty, SetSelected does nothing, so
    ''' GetAvailable offers every candidate.
    ''' </summary>
    Public sRole As String = ""
    ''' <summary>
    ''' Holds the HTML option elements for the role's current members, one per line, in the order
    ''' the query or sort returns them.
    ''' </summary>
    Public sSelected As String = ""
    ''' <summary>
    ''' Holds a key for each member already written to sSelected. Both GetAvailable routines check
    ''' it, so no name is offered in both lists. DB2 keys are lowercased and trimmed, while SQL
    ''' Server keys keep their exact text.
    ''' </summary>
    Private oSelected As New Hashtable

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.sRole = Request.QueryString("role")
        Me.sConnectionId = Request.QueryString("connectionId")

        ' Both base calls run before SetSelected, whose queries use sConnectionString,
        ' iConnectionType and sDbName.
        SetConnection()
        UpdateConnectionStringDb()

        ' mark selected roles
        SetSelected()

    End Sub

    Private Sub SetSelected()
        ' sets the data that will be used in the page, currently is the list
        ' of all users that belong to a role

        If sRole = "" Then Return

        ' Only the first three characters are compared, so any name starting with "SQL", such as
        ' "SQLServer", takes this path. Engines other than SQL Server and DB2 leave oSelected and
        ' sSelected empty.
        If Left(sDbName, 3) = "SQL" Then
            SetSelected_SQLServer()
        ElseIf sDbName = "DB2" Then
            SetSelected_DB2()
        End If

    End Sub

    Private Sub SetSelected_DB2()
        'sets the selected roles for DB2
        Dim oDbManager As New DbManager(Application)
        Dim dt As DataTable
        Dim sSQL As String

        ' Reads the role's grantees from the DB2 catalog, sorted by name so the options come out
        ' in order.
        sSQL = "select GRANTEE from SYSCAT.ROLEAUTH WHERE ROLENAME = '" & oDbManager.PadQuotes(sRole) & "' ORDER BY GRANTEE"
        dt = oDbManager.GetTable(sSQL, sConnectionString, iConnectionType)
        ' An empty result leaves both sSelected and oSelected unchanged.
        If dt.Rows.Count = 0 Then Return

        Dim i As Long
        Dim sGrantee As String
        For i = 0 To dt.Rows.Count - 1
            ' Appending "" turns a DBNull grantee into an empty string before trimming.
            sGrantee = Trim(dt.Rows(i).Item("GRANTEE") & "")
            ' The key is the lowercased, trimmed name, so repeats that differ only in case or
            ' padding add one option: "APPUSER " and "appuser" share the key "appuser".
            If oSelected.ContainsKey(LCase(Trim(sGrantee))) = False Then
                oSelected.Add(LCase(Trim(sGrantee)), True)
                sSelected = sSelected & "<option value=""" & sGrantee & """>" & sGrantee & "</option>" & vbCrLf
            End If
        Next
    End Sub

    Private Sub SetSelected_SQLServer()
        'sets the selected roles for SQL Server

        Dim oDbManager As New DbManager(Application)
        Dim dt As DataTable
        Dim sSQL As String

        ' sp_helprolemember lists the members of the named role, and the N prefix passes that name
        ' as a Unicode literal.
        sSQL = "exec sp_helprolemember N'" & oDbManager.PadQuotes(sRole) & "'"
        dt = oDbManager.GetTable(sSQL, sConnectionString, iConnectionType)
        If dt.Rows.Count = 0 Then Return

        ' Rows are sorted through a DataView on MemberName so the options come out alphabetically.
        Dim dv As New DataView(dt)
        dv.Sort = "MemberName"

        Dim i As Long
        Dim sMemberName As String
        For i = 0 To dv.Count - 1
            sMemberName = dv.Item(i).Item("MemberName") & ""
            ' Keys are compared by exact text here, unlike DB2, and the built-in principals dbo,
            ' sys and INFORMATION_SCHEMA are never listed.
            If oSelected.ContainsKey(sMemberName) = False AndAlso _
                    sMemberName <> "dbo" AndAlso _
                    sMemberName <> "sys" AndAlso _
                    sMemberName <> "INFORMATION_SCHEMA" Then
                oSelected.Add(sMemberName, True)
                sSelected = sSelected & "<option value=""" & sMemberName & """>" & sMemberName & "</option>" & vbCrLf
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns options for candidates not yet in the role. It reads oSelected, so it must run after
    ''' Page_Load has called SetSelected. For other engines it returns an empty string.
    ''' </summary>
    Function GetAvailable() As String

        If Left(sDbName, 3) = "SQL" Then
            Return GetAvailable_SQLServer()
        ElseIf sDbName = "DB2" Then
            Return GetAvailable_DB2()
        End If
        Return ""
    End Function

    Private Function GetAvailable_DB2() As String
        'gets available roles for db2


        Dim dt As DataTable
        Dim sSQL As String
        ' Gathers every grantee holding any privilege across the DB2 authorization views. It drops
        ' names that are themselves roles and the PUBLIC group, then sorts by name. UNION already
        ' discards duplicate grantees.
        sSQL = "select GRANTEE FROM (SELECT DISTINCT GRANTEE FROM SYSCAT.TABAUTH " & _
            "UNION select GRANTEE from SYSCAT.ROLEAUTH " & _
            "UNION SELECT DISTINCT GRANTEE FROM SYSCAT.INDEXAUTH " & _
            "UNION SELECT DISTINCT GRANTEE FROM SYSCAT.SCHEMAAUTH " & _
            "UNION SELECT DISTINCT GRANTEE FROM SYSCAT.TBSPACEAUTH " & _
            "UNION SELECT DISTINCT GRANTEE FROM SYSCAT.ROUTINEAUTH " & _
            "UNION SELECT DISTINCT GRANTEE FROM SYSCAT.PACKAGEAUTH " & _
            "UNION SELECT DISTINCT GRANTEE FROM SYSCAT.DBAUTH ) WHERE GRANTEE NOT IN " & _
            "(select ROLENAME from SYSCAT.ROLES) AND GRANTEE <> 'PUBLIC' ORDER BY GRANTEE"

        Dim oDbManager As New DbManager(Application)
        dt = oDbManager.GetTable(sSQL, sConnectionString, iConnectionType)
        If dt.Rows.Count = 0 Then Return ""

        Dim oHash As New Hashtable
        Dim sValue As String = ""

        Dim i As Long
        Dim sGrantee As String
        For i = 0 To dt.Rows.Count - 1
            sGrantee = dt.Rows(i).Item("GRANTEE") & ""
            ' Uses the same lowercased, trimmed form as SetSelected_DB2, so a current member
            ' stored as "APPUSER" is left out here.
            If oSelected.ContainsKey(LCase(Trim(sGrantee))) = False Then
                oHash.Add(sGrantee, True)
                sValue = sValue & "<option value=""" & sGrantee & """>" & sGrantee & "</option>" & vbCrLf
            End If
        Next


        Return sValue
    End Function
    Private Function GetAvailable_SQLServer() As String
        'gets available roles for SQL Server

        Dim dt As DataTable
        Dim sSQL As String
        ' sp_helpuser returns the database users, and each name is matched against oSelected by
        ' exact text.
        sSQL = "sp_helpuser"


        Dim oDbManager As New DbManager(Application)
        dt = oDbManager.GetTable(sSQL, sConnectionString, iConnectionType)
        If dt.Rows.Count = 0 Then Return ""

        Dim oHash As New Hashtable
        Dim sValue As String = ""

        Dim dv As New DataView(dt)
        dv.Sort = "UserName"

        Dim i As Long
        Dim sUserName As String
        For i = 0 To dv.Count - 1
            sUserName = dv.Item(i).Item("UserName") & ""
            ' oHash skips a user name already taken from an earlier row, so each user appears
            ' once. The same built-in principals as in SetSelected_SQLServer are excluded.
            If oSelected.ContainsKey(sUserName) = False AndAlso _
                oHash.ContainsKey(sUserName) = False AndAlso _
                sUserName <> "dbo" AndAlso _
                sUserName <> "sys" AndAlso _
                sUserName <> "INFORMATION_SCHEMA" Then
                oHash.Add(sUserName, True)
                sValue = sValue & "<option value=""" & sUserName & """>" & sUserName & "</option>" & vbCrLf
            End If
        Next

        Return sValue
    End Function
End Class
