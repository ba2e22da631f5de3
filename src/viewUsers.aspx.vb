''' <summary>
''' Lists the users of one database on a chosen connection as an HTML table, with each name linking
''' to viewUser.aspx for that connection, database and user. Page_Load sets the database and
''' connection from the query string. GetTable then dispatches on sDbName, and any exception during
''' rendering is written to the page as its message. The MySQL branch shows one tick-icon column per
''' database privilege. The SQL Server branch shows each user's login with a delete icon, skipping
''' the built-in dbo, sys and INFORMATION_SCHEMA users.
''' </summary>
Public Class viewUsers
    Inherits DbAdminBase

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        RestoreSession(False, False)
        sDatabaseName = Request.QueryString("db")
        sConnectionId = Request.QueryString("connectionId")
        SetConnection()
        UpdateConnectionStringDb()
    End Sub

    Public Sub GetTable()
        ' Without both a connection and a database there is nothing to query, so no table is
        ' written.
        If Trim(sConnectionId) = "" Or Trim(sDatabaseName) = "" Then
            '//NA
            Exit Sub
        End If
        Try
            If Left(sDbName, 3) = "SQL" Then
                GetTable_SqlServer()
            ElseIf sDbName = "MySql" Then
                GetTable_MySql()
            End If
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    Private Sub GetTable_MySql()
        Dim oDb As New DbManager(Application)
        Dim sQuery As String = "select u.User, d.Select_priv, d.Insert_priv, d.Update_priv, d.Delete_priv, d.Create_priv, d.Drop_priv, " & _
            " d.Grant_priv, d.References_priv, d.Index_priv, d.Alter_priv " & _
            " from mysql.user u left join mysql.db d ON u.User = d.User and d.db = '" & oDb.PadQuotes(sDatabaseName) & "'"

        Dim dt As DataTable
        dt = oDb.GetTable(sQuery, sConnectionString, iConnectionType)
        If dt.Rows.Count = 0 Then
            'NA
            Exit Sub
        End If

        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>User Name</th>" & vbCrLf)
        Response.Write("<th>Select</th>" & vbCrLf)
        Response.Write("<th>Insert</th>" & vbCrLf)
        Response.Write("<th>Update</th>" & vbCrLf)
        Response.Write("<th>Delete</th>" & vbCrLf)
        Response.Write("<th>Create</th>" & vbCrLf)
        Response.Write("<th>Drop</th>" & vbCrLf)
        Response.Write("<th>Grant</th>" & vbCrLf)
        Response.Write("<th>References</th>" & vbCrLf)
        Response.Write("<th>Index</th>" & vbCrLf)
        Response.Write("<th>Alter</th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)
        Dim sClass As String = ""

        Dim dv As New DataView(dt)
        dv.Sort = "User"
        Dim i As Long
        For i = 0 To dv.Count - 1
            ' mysql.user has one row per user and host, so a name with several hosts appears on
            ' several rows.
            Dim sUserName As String = dv(CInt(i))("User") & ""
            Response.Write("<tr " & sClass & ">")
            Response.Write("<td id='dtName" & i & "'>" & _
                "<a href='viewUser.aspx?connectionId=" & Server.HtmlEncode(Server.UrlEncode(sConnectionId)) & "&db=" & Server.HtmlEncode(Server.UrlEncode(sDatabaseName)) & "&user=" & Server.HtmlEncode(Server.UrlEncode(sUserName)) & "'>" & _
                "<img src='../images/ext/person1.gif' border='0' width=16 height=16> " & Server.HtmlEncode(sUserName) & "</a></td>" & vbCrLf)
            Response.Write("<td align=center>" & GetCheckedIcon(dv(CInt(i))("Select_priv") & "") & "</td>" & vbCrLf)
            Response.Write("<td align=center>" & GetCheckedIcon(dv(CInt(i))("Insert_priv") & "") & "</td>" & vbCrLf)
            Response.Write("<td align=center>" & GetCheckedIcon(dv(CInt(i))("Update_priv") & "") & "</td>" & vbCrLf)
            Response.Write("<td align=center>" & GetCheckedIcon(dv(CInt(i))("Delete_priv") & "") & "</td>" & vbCrLf)
            Response.Write("<td align=center>" & GetCheckedIcon(dv(CInt(i))("Create_priv") & "") & "</td>" & vbCrLf)
            Response.Write("<td align=center>" & GetCheckedIcon(dv(CInt(i))("Drop_priv") & "") & "</td>" & vbCrLf)
            Response.Write("<td align=center>" & GetCheckedIcon(dv(CInt(i))("Grant_priv") & "") & "</td>" & vbCrLf)
            Response.Write("<td align=center>" & GetCheckedIcon(dv(CInt(i))("References_priv") & "") & "</td>" & vbCrLf)
            Response.Write("<td align=center>" & GetCheckedIcon(dv(CInt(i))("Index_priv") & "") & "</td>" & vbCrLf)
            Response.Write("<td align=center>" & GetCheckedIcon(dv(CInt(i))("Alter_priv") & "") & "</td>" & vbCrLf)

            Response.Write("</tr>" & vbCrLf)
            ' Toggling after each row alternates the Shade class, so odd rows are shaded.
            If sClass = "" Then sClass = " class=Shade" Else sClass = ""
        Next
        Response.Write("</table>")
    End Sub

    Private Function GetCheckedIcon(ByVal s As String) As String
        ' The check ignores case, so "y" and "Y" both show as ticked, and an empty value from a
        ' missing mysql.db row shows unticked.
        If UCase(s) = "Y" Then
            Return "<img src='../images/checked.gif' width=13 height=13>"
        Else
            Return "<img src='../images/unchecked.gif' width=13 height=13>"
        End If
    End Function

    Private Sub GetTable_SqlServer()
        ' sp_helpuser can return a user once per role membership, and the oUserList check below
        ' keeps only the first row.
        Dim sQuery As String = "sp_helpuser"
        Dim oDb As New DbManager(Application)
        Dim dt As DataTable
        dt = oDb.GetTable(sQuery, sConnectionString, iConnectionType)
        Dim oUserList As New Hashtable
        If dt.Rows.Count = 0 Then
            'NA
            Exit Sub
        End If


        Response.Write("<table border=1 cellspacing=1 width='100%'>")
        Response.Write("<tr>")
        Response.Write("<th>User Name</th>")
        Response.Write("<th>Login Name</th>")
        Response.Write("<th>Delete</th>" & vbCrLf)
        Response.Write("</tr>" & vbCrLf)
        Dim sClass As String = ""
        ' The db link parameter comes from the trimmed query string rather than sDatabaseName.
        Dim sDb As String = Trim(Request.QueryString("db") & "")

        Dim dv As New DataView(dt)
        dv.Sort = "UserName"
        Dim i As Long
        For i = 0 To dv.Count - 1
            Dim sUserName As String = dv(CInt(i))("UserName") & ""
            ' Sorting by UserName puts duplicate rows next to each other, and the hashtable skips
            ' any name already shown.
            If Not oUserList.ContainsKey(sUserName) AndAlso _
                sUserName <> "dbo" AndAlso _
                sUserName <> "sys" AndAlso _
                sUserName <> "INFORMATION_SCHEMA" Then

                oUserList.Add(sUserName, True)

                Dim sLogin As String = dv(CInt(i))("LoginName") & ""
                Response.Write("<tr " & sClass & ">")
                ' i is the DataView index, so skipped rows leave gaps in the dtName ids.
                Response.Write("<td id='dtName" & i & "'>" & _
                    "<a href='viewUser.aspx?connectionId=" & Server.HtmlEncode(Server.UrlEncode(sConnectionId)) & "&db=" & Server.HtmlEncode(Server.UrlEncode(sDb)) & "&user=" & Server.HtmlEncode(Server.UrlEncode(sUserName)) & "'>" & _
                    "<img src='../images/ext/person1.gif' border='0' width=16 height=16> " & Server.HtmlEncode(sUserName) & "</a></td>")
                Response.Write("<td align=center>" & Server.HtmlEncode(sLogin) & "</td>")
                ' Delete receives the same index as the row's dtName cell id, which ties the icon
                ' to the name cell in client script.
                Response.Write("<td align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")

                Response.Write("</tr>" & vbCrLf)
                If sClass = "" Then sClass = " class=Shade" Else sClass = ""
            End If

        Next
        Response.Write("</table>")
    End Sub
End Class
