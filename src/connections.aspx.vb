Imports System.Data.OleDb
Imports System.Text

''' <summary>
''' Admin page that lists Connection records, adds, updates and deletes them, and rewrites the role
''' and user permissions tied to the selected one. The protected fields carry state from the post
''' handling in Page_Load to the Get* methods.
''' </summary>
Public Class connections
    Inherits RpBase

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Id of the selected connection. It is blank or numeric text after Page_Load and is placed
    ''' straight into the SQL of later queries. "0" marks the synthetic "New Connection" entry.
    ''' </summary>
    Protected sConnectionId As String
    Protected sConnectionString As String
    Protected sConnectionName As String
    ''' <summary>
    ''' Starts at 1 so that, with nothing loaded, GetConnectionTypeSelect preselects the "SQL OLEDB"
    ''' option.
    ''' </summary>
    Protected iConnectionType As Integer = 1
    Protected sSchemaName As String
    Protected sDBName As String
    Protected sMsg As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Expires of 0 keeps the browser from reusing a cached copy of the admin page.
        Response.Expires = 0
        If Trim(Session("UserId")) = "" Then
            Response.Redirect("../login.aspx?redirect=" & Request.ServerVariables("SCRIPT_NAME"))
        End If

        ' Signed-in users who are not administrators are sent to the design page instead.
        If Session("IsAdmin") = False Then
            Response.Redirect("../DbAdmin/design.aspx")
        End If

        sConnectionId = Request.Form("hdnConnectionId")
        ' Only text that Long.TryParse accepts survives here, so "12" is kept while "abc" or an
        ' empty post becomes "".
        If Not IsId(sConnectionId) Then sConnectionId = ""

        ' Only one action runs per post. Add and update are each followed by UpdatePermissions,
        ' which relies on sConnectionId, and AddConnection fills that id with the new identity.
        If Request.Form("btnAdd") <> "" Then
            AddConnection()
            UpdatePermissions()
        ElseIf Request.Form("btnUpdate") <> "" Then
            UpdateConnection()
            UpdatePermissions()
        ElseIf Request.Form("btnDelete") <> "" Then
            Dim i As Integer
            ' GetValues returns Nothing when no delete checkbox was ticked, so the loop is
            ' skipped.
            If Not Request.Form.GetValues("chkDelete") Is Nothing Then
                For i = 0 To Request.Form.GetValues("chkDelete").Length - 1
                    DeleteConnection(Request.Form.GetValues("chkDelete")(i))
                Next
            End If
        Else
            ' A plain load or a click on a list entry reloads the fields for the posted id.
            GetConnection()
        End If
    End Sub

    Private Function IsId(ByVal s As String) As Boolean
        Dim n As Long
        Return Long.TryParse(s, n)
    End Function

    Protected Function GetConnectionTypeSelect() As String
        Return "<OPTION " & IIf(iConnectionType = 1, "selected", "") & " value=1>SQL OLEDB</OPTION>" & vbCrLf & _
              "<OPTION " & IIf(iConnectionType = 3, "selected", "") & " value=3>SQL Server</OPTION>" & vbCrLf & _
              "<OPTION " & IIf(iConnectionType = 4, "selected", "") & " value=4>SQL ODBC</OPTION>" & vbCrLf
    End Function

    ''' <summary>
    ''' Builds the connection list as an HTML table. The first row is always the fixed "New
    ''' Connection" entry with id "0" and type "1", followed by one row per stored connection.
    ''' "order by 2" sorts these by ConnectionName.
    ''' </summary>
    Protected Function GetList() As String
        Dim sSql As String = "SELECT ConnectionId, ConnectionName, ConnectionType FROM Connection order by 2"
        Dim helper As New Helper(Application)
        Dim oDr As OleDbDataReader = helper.GetDataReader(sSql)
        Dim sb As New Text.StringBuilder
        Dim sId, sName, sType, sSelectedId As String
        ' Reads the raw hidden field rather than the checked sConnectionId and compares it only as
        ' text against each id.
        sSelectedId = Request.Form("hdnConnectionId")

        sb.Append("<table>")
        sb.Append("<tr><td nowrap>")
        sb.Append(GetItemString("0", sSelectedId, "New Connection", "1"))
        sb.Append("</td></tr>")

        While oDr.Read()
            sId = oDr.GetValue(oDr.GetOrdinal("ConnectionId"))
            sName = oDr.GetValue(oDr.GetOrdinal("ConnectionName"))
            ' Appending "" turns a DBNull type into an empty string.
            sType = oDr.GetValue(oDr.GetOrdinal("ConnectionType")) & ""
            sb.Append("<tr><td nowrap>")
            sb.Append(GetItemString(sId, sSelectedId, sName, sType))
            sb.Append("</td></tr>")
        End While

        sb.Append("</table>")

        oDr.Close()

        Return sb.ToString
    End Function

    ''' <summary>
    ''' The selected row gets a checked box and underlined text with no link. Every other row links
    ''' to the client SelectConnection function. For example, iId "7" with iSelectedId "7" renders
    ''' checked and underlined. The "0" row's checkbox is disabled unless that row is the selected
    ''' one.
    ''' </summary>
    Private Function GetItemString(ByVal iId As String, ByVal iSelectedId As String, ByVal sName As String, ByVal sType As String)
        Dim sb As New StringBuilder
        Dim disabled As String

        If iId = "0" Then disabled = " disabled "

        If iId = iSelectedId Then
            sb.Append("<input input type=checkbox name=chkDelete value='" & iId & "' checked >")
            sb.Append("<u>")
        Else
            sb.Append("<input input type=checkbox name=chkDelete value='" & iId & "'" & disabled & ">")
            sb.Append("<a href='javascript: SelectConnection(" & iId & ")'>")
        End If


        ' Type "2" is drawn with a different icon, although GetConnectionTypeSelect offers no
        ' option with value 2.
        If sType = "2" Then
            sb.Append("<img src='../images/ext/connectMdx.gif' border=0 width=16 height=16'>")
        Else
            sb.Append("<img src='../images/ext/connect.gif' border=0 width=16 height=16'>")
        End If

        sb.Append(HttpUtility.HtmlEncode(sName))
        If iId = iSelectedId Then
            sb.Append("</u>")
        Else
            sb.Append("</a>" & vbCrLf)
        End If

        Return sb.ToString
    End Function

    Private Sub GetConnection()
        ' Nothing is loaded for a blank id or for the "New Connection" entry "0", so the fields
        ' keep their defaults.
        If sConnectionId = "" Or sConnectionId = "0" Then Exit Sub

        Dim oEncoder As New Encoder
        Dim sSql As String = "SELECT ConnectionName, ConnectionString, ConnectionType, DbName, SchemaName FROM Connection Where ConnectionId = " & sConnectionId
        Dim helper As New Helper(Application)
        Dim oDr As OleDbDataReader = helper.GetDataReader(sSql)

        If oDr.Read() Then
            sConnectionName = oDr.GetValue(oDr.GetOrdinal("ConnectionName")) & ""
            iConnectionType = oDr.GetValue(oDr.GetOrdinal("ConnectionType"))
            sDBName = oDr.GetValue(oDr.GetOrdinal("DbName")) & ""
            sSchemaName = oDr.GetValue(oDr.GetOrdinal("SchemaName")) & ""
            ' The connection string is stored encrypted and is decrypted with Encoder for display
            ' and for GetSchemaSelect.
            sConnectionString = oEncoder.Decrypt(oDr.GetValue(oDr.GetOrdinal("ConnectionString") & ""))
        End If
        oDr.Close()
    End Sub

    Private Sub AddConnection()
        Dim oEncoder As New Encoder
        Dim helper As New Helper(Application)
        sConnectionName = helper.PadQuotes(Request.Form("txtConnectionName"))
        iConnectionType = Request.Form("selConnectionType")
        sDBName = Request.Form("selDBName")
        ' Encryption happens before PadQuotes, so the quote escaping is applied to the encrypted
        ' text.
        sConnectionString = helper.PadQuotes(oEncoder.Encrypt(Request.Form("txtConnectionString")))

        ' The batch ends with "select @@IDENTITY", so the single GetSingleSqlValue call both
        ' inserts the row and returns the new id.
        Dim sSql As String = "INSERT INTO [Connection] (ConnectionName, ConnectionString, ConnectionType, DbName) " & _
                     " VALUES ('" & sConnectionName & _
                      "', '" & sConnectionString & _
                      "'," & iConnectionType & _
                      ", '" & helper.PadQuotes(sDBName) & _
                      "'); select @@IDENTITY"
       
        sConnectionId = helper.GetSingleSqlValue(sSql)

        ' Restores the raw form text, so the page redisplays what was typed instead of the escaped
        ' or encrypted values.
        sConnectionName = Request.Form("txtConnectionName")
        sConnectionString = Request.Form("txtConnectionString")
    End Sub

    Private Sub UpdateConnection()
        ' The "New Connection" entry has no row to update.
        If sConnectionId = "0" Then Exit Sub

        ' This local variable hides the sSchemaName field. The field is refilled by GetConnection
        ' at the end of the method. A schema value of "0" is stored as an empty string.
        Dim sSchemaName As String = Request.Form("selSchemaName")
        If sSchemaName = "0" Then sSchemaName = ""

        Dim sSql As String
        Dim oEncoder As New Encoder
        Dim helper As New Helper(Application)
        sSql = "UPDATE [Connection] " & _
        " SET ConnectionName = '" & helper.PadQuotes(Request.Form("txtConnectionName")) & "'," & _
        " ConnectionType = " & CInt(Request.Form("selConnectionType")) & "," & _
        " DbName = '" & helper.PadQuotes(Request.Form("selDbName")) & "'," & _
        " SchemaName = '" & helper.PadQuotes(sSchemaName) & "'," & _
        " ConnectionString = '" & helper.PadQuotes(oEncoder.Encrypt(Request.Form("txtConnectionString"))) & "'" & _
        " Where ConnectionId = " & sConnectionId

        ExecuteSql(sSql)

        ' Reloads the row so the fields show the stored and decrypted values after the update.
        GetConnection()
    End Sub

    Private Sub DeleteConnection(ByVal sId As String)
        ' Each checked id is checked on its own, and "0" or non-numeric values are skipped.
        If sId = "0" Or Not IsId(sId) Then Exit Sub

        Dim sSql As String = "Delete FROM Connection Where ConnectionId = " & sId
        Try
            ExecuteSql(sSql)
        Catch ex As Exception
            ' Any error during the delete just sets sMsg and the loop moves on, so only the last
            ' failure's message remains.
            sMsg = "Can not delete Connection"
        End Try

    End Sub

    ''' <summary>
    ''' Permissions are replaced wholesale. The existing rows for the connection are deleted, then
    ''' one row is inserted per selected numeric id, so an empty selection leaves no permissions at
    ''' all.
    ''' </summary>
    Private Sub UpdatePermissions()
        If sConnectionId = "" Or sConnectionId = "0" Then Exit Sub

        ExecuteSql("DELETE FROM ConnectionRolePermission WHERE ConnectionId = " & sConnectionId)
        If Not Request.Form.GetValues("selSelectedRoles") Is Nothing Then
            Dim sSql, sId As String
            Dim i As Integer
            ' The loop counts from 1 to Length and reads index i - 1, which covers every posted
            ' value.
            For i = 1 To Request.Form.GetValues("selSelectedRoles").Length
                sId = Request.Form.GetValues("selSelectedRoles").GetValue(i - 1)

                If IsId(sId) Then
                    sSql = "INSERT INTO ConnectionRolePermission(RoleId, ConnectionId) VALUES(" & sId & ", " & sConnectionId & ")"
                    ExecuteSql(sSql)
                End If
            Next
        End If

        ExecuteSql("DELETE FROM ConnectionUserPermission WHERE ConnectionId = " & sConnectionId)
        If Not Request.Form.GetValues("selSelectedUsers") Is Nothing Then
            Dim sSql, sId As String
            Dim i As Integer
            For i = 1 To Request.Form.GetValues("selSelectedUsers").Length
                sId = Request.Form.GetValues("selSelectedUsers").GetValue(i - 1)

                If IsId(sId) Then
                    sSql = "INSERT INTO ConnectionUserPermission(UserId, ConnectionId) VALUES(" & sId & ", " & sConnectionId & ")"
                    ExecuteSql(sSql)
                End If
            Next
        End If

    End Sub


    ''' <summary>
    ''' Creates a new Helper for every statement, so each statement runs as its own command.
    ''' </summary>
    Private Sub ExecuteSql(ByVal sSql As String)
        Dim helper As New Helper(Application)
        helper.ExecuteCommand(sSql)
    End Sub

    Private Function GetSelect(ByVal sSql As String, ByRef selectedItem As String) As String
        Dim helper As New Helper(Application)
        Return helper.GetSelect(sSql, selectedItem)
    End Function


    Public Function GetSelectedRolesSelect() As String
        ' Only a blank id returns nothing. For "0" the query matches no permission rows, so the
        ' selected list is empty while the available lists below show every role or user.
        If sConnectionId = "" Then Return ""

        Dim sSql As String = "SELECT r.RoleId, r.RoleName FROM ConnectionRolePermission p INNER JOIN Role r ON p.RoleId = r.RoleId WHERE p.ConnectionId = " & sConnectionId
        Return GetSelect(sSql, "")
    End Function

    Public Function GetAvailableRolesSelect() As String
        If sConnectionId = "" Then Return ""

        ' The connection filter sits in the ON clause, so a role linked only to other connections
        ' still counts as available. "p.RoleId IS NULL" then keeps just the roles with no link to
        ' this connection.
        Dim sSql As String = "SELECT r.RoleId, r.RoleName FROM Role r LEFT JOIN ConnectionRolePermission p ON p.RoleId = r.RoleId and p.ConnectionId = " & sConnectionId & " WHERE p.RoleId IS NULL"
        Return GetSelect(sSql, "")
    End Function


    Public Function GetSelectedUsersSelect() As String
        If sConnectionId = "" Then Return ""

        Dim sSql As String = "SELECT u.UserId, u.FirstName + ' ' + u.LastName AS FullName FROM ConnectionUserPermission p INNER JOIN AppUser u ON p.UserId = u.UserId WHERE p.ConnectionId = " & sConnectionId
        Return GetSelect(sSql, "")
    End Function

    Public Function GetAvailableUsersSelect() As String
        If sConnectionId = "" Then Return ""

        ' Uses the same LEFT JOIN pattern as the available roles list, applied to AppUser and
        ' ConnectionUserPermission.
        Dim sSql As String = "SELECT u.UserId, u.FirstName + ' ' + u.LastName AS FullName FROM AppUser u LEFT JOIN ConnectionUserPermission p ON p.UserId = u.UserId and p.ConnectionId = " & sConnectionId & " WHERE p.UserId IS NULL"
        Return GetSelect(sSql, "")
    End Function

    ''' <summary>
    ''' Removes CRLF pairs first, then any lone CR, then double quotes, so "a""b" becomes "ab". A
    ''' lone LF is left in place.
    ''' </summary>
    Public Function FormatMsg(ByVal s As String) As String
        s = Replace(s, vbCrLf, "")
        s = Replace(s, vbCr, "")
        s = Replace(s, """", "")
        Return s
    End Function

    Public Function GetSchemaSelect() As String
        ' A connection string is only present after GetConnection, UpdateConnection or
        ' AddConnection has set it, so a new entry gets no schema list.
        If sConnectionString = "" Then Return ""

        Dim dbManager As New DbManager(Application)
        Return dbManager.GetSchemaSelect(sConnectionString, sSchemaName, sDBName, iConnectionType)
    End Function


End Class
