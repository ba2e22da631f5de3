''' <summary>
''' Renders a database browser tree as HTML and answers the client's follow-up requests for one
''' branch at a time. A full page request picks the connection from the posted form or the query
''' string, builds an OPTION list of the connections the session user may use, and GetDatabaseList
''' writes the top-level folders and one node per database or schema, each with fixed child folders
''' whose ids encode the database index and a folder type number. When the query string carries
''' type, Page_Load writes only that folder's item list (tables, views, procedures, functions,
''' triggers, users, roles or logins) and ends the response. When it carries table, Page_Load writes
''' that table's columns as XML instead. Every branch chooses its SQL and the column names it reads
''' from sDbName, and the numbers written into element ids and onclick calls are the same indexes
''' the branch requests work with.
''' </summary>
Public Class DbAdminTree
    Inherits DbAnalyzerBase

    ''' <summary>
    ''' Number of connection rows found by GetConnectionSelect; it keeps its initial 0 when that
    ''' method does not run (connectionId on the query string) or returns early (no signed-in user).
    ''' </summary>
    Protected iConnectionCount As Integer = 0
    ''' <summary>
    ''' OPTION markup for the connection picker, filled only on requests whose query string has no
    ''' connectionId.
    ''' </summary>
    Protected sConnectionSelect As String = ""
    ''' <summary>
    ''' Position, as text, of the database node whose name matches sSelectedDatabaseName; set to "0"
    ''' when the database query returns no rows, and left at its initial value when no row matches.
    ''' </summary>
    Protected sSelectedDatabaseKey As String = ""
    ''' <summary>
    ''' Database (or, for ORA, schema) the tree treats as current: taken from GetDatabaseName, then
    ''' replaced by the db query value when one is given.
    ''' </summary>
    Dim sSelectedDatabaseName As String = ""

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(False, True)

        ' A posted picker value wins over the connectionId in the query string; with neither,
        ' sConnectionId keeps whatever value it already held.
        If Request.Form("selConnectionId") <> "" Then
            sConnectionId = Request.Form("selConnectionId")
        ElseIf Request.QueryString("connectionId") <> "" Then
            sConnectionId = Request.QueryString("connectionId")
        End If

        ' Branch requests carry connectionId, so the picker list is built only for full page
        ' loads. GetConnectionSelect may overwrite sConnectionId when exactly one connection
        ' exists, which is why it runs before SetConnection.
        If Request.QueryString("connectionId") = "" Then
            sConnectionSelect = GetConnectionSelect()
        End If

        SetConnection()

        ' Runs after SetConnection because GetDatabaseName relies on the connection details set up
        ' just above (or on sSchemaName for ORA).
        sSelectedDatabaseName = Me.GetDatabaseName
        If Request.QueryString("db") <> "" Then
            sSelectedDatabaseName = Request.QueryString("db")
        End If

        ' Branch request: type matches the iType numbers GetDatabaseNode gives the folders (1
        ' Tables up to 7 Roles), plus "logins" for the Logins folder. Types 8 and 9 (Sessions,
        ' Index Usage) and unknown values write nothing here, but the response is still ended.
        If Request.QueryString("type") <> "" Then
            UpdateConnectionStringDb()
            ' Only a value that parses as an integer reaches the generated onclick script;
            ' anything else becomes an empty string.
            Dim sNodeId As String = GetNodeId()
            Select Case Request.QueryString("type")
                Case "1"
                    Response.Write(GetTableList(sNodeId))

                Case "2"
                    Response.Write(GetViewList(sNodeId))

                Case "3"
                    Response.Write(GetSpList(sNodeId))

                Case "4"
                    Response.Write(GetFunctionsList(sNodeId))

                Case "5"
                    Response.Write(GetTriggersList(sNodeId))

                Case "6"
                    Response.Write(GetUserList(sNodeId))

                Case "7"
                    Response.Write(GetRoleList(sNodeId))

                Case "logins"
                    Response.Write(GetLoginList())

            End Select

            ' Ending here keeps the page markup out of the response, so the client receives only
            ' the fragment.
            Response.End()

        ElseIf Request.QueryString("table") <> "" Then
            UpdateConnectionStringDb()
            Response.ContentType = "text/xml"
            Response.Write(EncloseTag("root", GetColumnXml(Request.QueryString("table"))))
            Response.End()

        End If

    End Sub

    ''' <summary>
    ''' Re-formats the id query value as a plain invariant-culture integer, e.g. " 12 " gives "12"
    ''' and "12abc" or a missing id gives "". This keeps the value that is echoed into script calls
    ''' numeric.
    ''' </summary>
    Private Function GetNodeId() As String
        Dim iId As Integer
        If Integer.TryParse(Request.QueryString("id"), iId) Then
            Return iId.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Writes the whole tree into the response and does nothing unless both the database kind and
    ''' the connection string are set. Any exception is written as plain text and the response is
    ''' ended, so part of a tree may come before the message.
    ''' </summary>
    Public Sub GetDatabaseList()
        If (Trim(sDbName) = "" Or sConnectionString = "") Then
            Exit Sub
        End If

        Try
            GetDatabaseTree()
        Catch ex As Exception
            Response.Write(ex.Message)
            Response.End()
        End Try
    End Sub

    ''' <summary>
    ''' DB2 and JET get one expanded node without running a query: DB2 uses the selected database
    ''' name and JET a fixed label. Neither gets the Databases or Logins folder.
    ''' </summary>
    Private Sub GetDatabaseTree()
        If sDbName = "DB2" Then
            GetDatabaseNode(sSelectedDatabaseName, 0, True)
            Exit Sub
        ElseIf sDbName = "JET" Then
            GetDatabaseNode("Database", 0, True)
            Exit Sub
        End If

        Dim sSql As String = ""
        ' The SQL Server procedure and the Oracle query both give a DATABASE_NAME column, while
        ' MySql gives SCHEMA_NAME, as read in the loop below. Other kinds leave sSql empty and
        ' write nothing.
        Select Case sDbName
            Case "SQL2000", "SQL2005"
                sSql = "sp_databases"
            Case "MySql"
                sSql = "select SCHEMA_NAME from INFORMATION_SCHEMA.SCHEMATA"
            Case "ORA"
                sSql = "select distinct OWNER as DATABASE_NAME from ALL_TABLES order by 1"
        End Select

        If sSql = "" Then
            Exit Sub
        End If

        Dim dreader As New GenericDataReader(Application)
        dreader.SetCommonDataReader(sSql, sConnectionString, iConnectionType)

        Dim i As Integer

        ' With no rows the tree still shows the selected database, expanded, as index 0, inside
        ' the Databases folder and followed by Logins, so the layout matches the normal path.
        If Not dreader.HasRows Then
            sSelectedDatabaseKey = "0"
            GetDatabasesFolder()
            GetDatabaseNode(sSelectedDatabaseName, 0, True)
            ' Closes the divDbs container that GetDatabasesFolder leaves open.
            Response.Write("</div>" & vbCrLf)
            GetLoginsFolder()

            dreader.Close()
            Exit Sub
        End If

        GetDatabasesFolder()

        Dim sDatabaseName As String = ""
        i = 0
        ' i counts every row in reader order, so it is the node's position and becomes the number
        ' in the imgDB/divDB ids and in the ExpandDB/SelectDB calls.
        Do While dreader.Read
            If sDbName = "MySql" Then
                sDatabaseName = dreader.GetValue(dreader.GetOrdinal("SCHEMA_NAME"))
            Else
                sDatabaseName = dreader.GetValue(dreader.GetOrdinal("DATABASE_NAME"))
            End If

            ' The match ignores case and surrounding spaces, e.g. " Sales " matches "sales". If
            ' several rows match, the last one sets the key.
            If LCase(Trim(sDatabaseName)) = LCase(Trim(sSelectedDatabaseName)) Then
                sSelectedDatabaseKey = CStr(i)
            End If
            ' Nodes written by this loop start collapsed, because bExpandNode defaults to False.
            GetDatabaseNode(sDatabaseName, i)

            i += 1
        Loop
        dreader.Close()

        ' Closes divDbs before the Logins folder, so Logins sits beside Databases rather than
        ' inside it.
        Response.Write("</div>" & vbCrLf)
        GetLoginsFolder()

    End Sub

    ''' <summary>
    ''' Writes one database node: a plus/minus toggle image, the HTML-encoded clickable name, and
    ''' then a divDB{i} container for its folders that is hidden unless bExpandNode is set.
    ''' </summary>
    Private Sub GetDatabaseNode(ByVal sDatabaseName As String, ByVal i As Integer, Optional ByVal bExpandNode As Boolean = False)
        Response.Write("<div>")
        Response.Write("<img id='" & "imgDB" & i & "' " & _
            "src='../images/" & IIf(bExpandNode, "minus", "plus") & ".gif' width=12 height=10 " & _
            "border=0 onclick='ExpandDB(" & i & ")' style='cursor:pointer'>")

        Response.Write(" <span id='divDbNode" & i & "' class=Hand onclick='SelectDB(" & i & ")' " & _
            "onmouseover='OverItem(this)' onmouseout='OutItem(this)'>")
        Response.Write("<img src='../images/database_blue.gif' width=14 height=18> " & Server.HtmlEncode(sDatabaseName) & "</span>" & vbCrLf)

        Response.Write("</div>" & vbCrLf)

        Response.Write("<div id='" & "divDB" & i & "' " & IIf(bExpandNode, "", " style='display:none;'") & ">" & vbCrLf)

        ' Folder type numbers are shared with the type switch in Page_Load: 1 Tables, 2 Views, 3
        ' Stored Procedures, 4 Functions, 5 Triggers, 6 Users, 7 Roles. 8 and 9 have no list
        ' there.
        GetDatabaseFolder("Tables", i, 1)
        GetDatabaseFolder("Views", i, 2)
        ' JET gets only Tables and Views. Below, Users is left out for ORA and DB2, and Roles for
        ' ORA and MySql.
        If sDbName <> "JET" Then
            GetDatabaseFolder("Stored Procedures", i, 3)
            GetDatabaseFolder("Functions", i, 4)
            GetDatabaseFolder("Triggers", i, 5)
            If sDbName <> "ORA" AndAlso sDbName <> "DB2" Then GetDatabaseFolder("Users", i, 6)
            If sDbName <> "ORA" AndAlso sDbName <> "MySql" Then GetDatabaseFolder("Roles", i, 7)
            ' Sessions is written without an expander, so it can be selected but not expanded.
            GetDatabaseFolderWithoutExpand("Sessions", i, 8)
        End If

        ' Index Usage appears only for SQL2005 and ORA, and for ORA it is added after the block
        ' above.
        If sDbName = "SQL2005" Or sDbName = "ORA" Then
            GetDatabaseFolderWithoutExpand("Index Usage", i, 9)
        End If

        Response.Write("</div>" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Writes a collapsed folder row and an empty hidden container for the folder's items. For
    ''' example, database 2's Views folder gets imgDbFolder2_2, divDbFolderNode2_2 and
    ''' divDbFolder2_2, and its clicks call ExpandDbFolder(2,2) and SelectDBFolder(2,2).
    ''' </summary>
    Private Sub GetDatabaseFolder(ByVal sFolderName As String, ByVal i As Integer, ByVal iType As Integer)
        Response.Write("<div style='margin-left: 7px;'>")
        Response.Write("<img id='" & "imgDbFolder" & i & "_" & iType & "' src='../images/plus.gif' " & _
            "width=12 height=10 border=0 " & _
            "onclick='ExpandDbFolder(" & i & "," & iType & ")' style='cursor:pointer'>")

        Response.Write(" <span  id='divDbFolderNode" & i & "_" & iType & "' class=Hand onclick='SelectDBFolder(" & i & "," & iType & ")' " & _
            "onmouseover='OverItem(this)' onmouseout='OutItem(this)'>")

        Response.Write(" <img src='../images/folder_blue.gif' width=17 height=14> " & _
            sFolderName & "</span></div>" & vbCrLf)
        Response.Write("<div id='" & "divDbFolder" & i & "_" & iType & "' style='display:none;'>" & "</div>" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Folder without expander (+ - icon)
    ''' </summary>
    Private Sub GetDatabaseFolderWithoutExpand(ByVal sFolderName As String, ByVal i As Integer, ByVal iType As Integer)
        ' The wider left margin makes up for the missing expander image so the label lines up with
        ' the other folders.
        Response.Write("<div style='margin-left: 23px;'>")
        Response.Write(" <span  id='divDbFolderNode" & i & "_" & iType & "' class=Hand onclick='SelectDBFolder(" & i & "," & iType & ")' " & _
                "onmouseover='OverItem(this)' onmouseout='OutItem(this)'>")
        Response.Write(" <img src='../images/folder_blue.gif' width=17 height=14> " & _
            sFolderName & "</span></div>" & vbCrLf)
        ' Uses the same divDbFolder{i}_{type} container id pattern as GetDatabaseFolder, so both
        ' kinds of folder share one naming scheme.
        Response.Write("<div id='" & "divDbFolder" & i & "_" & iType & "' style='display:none;'>" & "</div>" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Writes the top-level folder, shown expanded and labelled Schemas for ORA and Databases
    ''' otherwise, and leaves divDbs open. The caller writes the database nodes into it and must
    ''' write the closing &lt;/div&gt;.
    ''' </summary>
    Private Sub GetDatabasesFolder()
        Response.Write("<div>")
        Response.Write("<img id='imgDbs' src='../images/minus.gif' width=12 height=10 border=0 " & _
            "onclick='ExpandDbsFolder()' style='cursor:pointer'>")

        Response.Write(" <span  id='divDbsNode' class=Hand onclick='SelectDatabases()' " & _
            "onmouseover='OverItem(this)' onmouseout='OutItem(this)'>")
        Response.Write(" <img src='../images/folder_blue.gif' width=17 height=14> ")
        If sDbName = "ORA" Then
            Response.Write("Schemas")
        Else
            Response.Write("Databases")
        End If
        Response.Write("</span></div>" & vbCrLf)

        Response.Write("<div id='divDbs' style='margin-left: 7px;'>" & vbCrLf)
    End Sub

    ''' <summary>
    ''' The Logins folder starts collapsed with an empty hidden divLogins container; the type=logins
    ''' branch in Page_Load produces the matching list.
    ''' </summary>
    Private Sub GetLoginsFolder()
        Response.Write("<div>")
        Response.Write("<img id='imgLogins' src='../images/plus.gif' width=12 height=10 border=0 " & _
            "onclick='ExpandLogins()' style='cursor:pointer'>")
        Response.Write(" <span  id='divLoginsNode' class=Hand onclick='SelectLogins()' " & _
            "onmouseover='OverItem(this)' onmouseout='OutItem(this)'>")

        Response.Write(" <img src='../images/folder_blue.gif' width=17 height=14> Logins</span></div>" & vbCrLf)

        Response.Write("<div id='divLogins' style='display:none; margin-left: 7px;'></div>" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Builds OPTION tags for the connections chosen by GetReportConnectionSql and marks the page's
    ''' current connection as selected. When exactly one connection exists it is always selected and
    ''' also stored in Me.sConnectionId, so the page connects without the user choosing. A missing
    ''' or empty session UserId gives an empty result.
    ''' </summary>
    Private Function GetConnectionSelect() As String
        If Session("UserId") = "" Then
            ' Not logged in (no session): return empty
            Return ""
        End If

        Dim dbm As New DbManager(Application)

        Dim sb As New System.Text.StringBuilder
        Dim dt As DataTable = dbm.GetTable(Me.GetReportConnectionSql)
        Dim iCount As Integer

        ' Stored once so that the single-connection test below uses the total row count, not the
        ' loop position.
        iConnectionCount = dt.Rows.Count
        Dim sConnectionId As String
        Dim sConnectionName As String
        Dim sSelected As String
        For iCount = 0 To dt.Rows.Count - 1
            ' Columns are read by position, 0 ConnectionId and 1 ConnectionName, as both queries
            ' select them; appending "" turns DBNull into an empty string.
            sConnectionId = dt.Rows(iCount).Item(0) & ""
            sConnectionName = dt.Rows(iCount).Item(1) & ""

            sSelected = ""
            ' The local sConnectionId hides the field, so Me. is needed to compare against the
            ' page's current connection.
            If Me.sConnectionId = sConnectionId OrElse iConnectionCount = 1 Then
                sSelected = "selected"
            End If

            If iConnectionCount = 1 Then
                ' auto connect, overwrite sConnectionId
                Me.sConnectionId = sConnectionId
            End If

            sb.Append("<OPTION " & sSelected & " value=""" & Server.HtmlEncode(sConnectionId) & """>" & Server.HtmlEncode(sConnectionName) & "</OPTION>" & vbCrLf)
        Next

        Return sb.ToString

    End Function

    ''' <summary>
    ''' The connections the signed-in user may use: every one for an administrator.
    ''' </summary>
    Private Function GetReportConnectionSql() As String
        ' A non-administrator gets the connections granted through any of their roles combined
        ' with those granted to them directly. UNION removes duplicates, so a connection granted
        ' both ways is listed once. Only the administrator query has an ORDER BY.
        If Session("IsAdmin") = True Then
            Return "SELECT ConnectionId, ConnectionName FROM Connection ORDER BY ConnectionName"
        Else
            Return "SELECT ConnectionId, ConnectionName FROM Connection c " & _
                "WHERE ConnectionId in ( " & _
                "SELECT p.ConnectionId FROM UserRole u INNER JOIN ConnectionRolePermission p ON u.RoleId = p.RoleId WHERE u.UserId = " & Session("UserId") & " UNION" & _
                " SELECT ConnectionId FROM ConnectionUserPermission WHERE UserId = " & Session("UserId") & ")"
        End If
    End Function

    ''' <summary>
    ''' Describes a table's columns by reading the schema of a query that returns no rows. For ORA
    ''' an unqualified name is prefixed with the selected schema, e.g. EMP with schema HR becomes
    ''' HR.EMP, while a name that already contains a dot, or any name when no schema is selected, is
    ''' used unchanged.
    ''' </summary>
    Private Function GetColumnXml(ByVal sTable As String) As String
        If sDbName = "ORA" AndAlso sTable.IndexOf(".") = -1 AndAlso sSelectedDatabaseName <> "" Then
            sTableName = sSelectedDatabaseName & "." & sTable     ' schema
        Else
            sTableName = sTable
        End If

        Dim dbm As New DbManager(Application)
        Dim sResult As String = ""
        Dim sSql As String
        ' where 0=1 matches no rows, so the query yields only column metadata.
        sSql = "select * from " & dbm.PadColumnName(sTableName, sDbName, True) & " where 0=1"

        dbm.bKeyInfo = True
        Dim oRows As DataRowCollection = dbm.GetDataRowCollection(sSql, sConnectionString, iConnectionType)

        Dim i As Integer
        For i = 0 To oRows.Count - 1
            Dim sColName As String = oRows(i)("ColumnName")
            ' DATATYPE holds a .NET type, and its full name (e.g. System.Int32) is mapped by
            ' dbm.GetDataType.
            Dim sDataType As String = dbm.GetDataType(oRows(i)("DATATYPE").FullName)
            Dim bAllowDbNull As Boolean = oRows(i)("AllowDBNull")
            Dim sColSize As String = oRows(i)("ColumnSize")
            Dim bIsKey As Boolean = oRows(i)("IsKey")
            Dim bIsAutoInc As Boolean = oRows(i)("IsAutoIncrement")

            ' Oracle's ROWID pseudo-column is left out of the list.
            If LCase(sColName) = "rowid" And UCase(sDbName) = "ORA" Then
                Continue For
            End If

            ' Boolean flags are written as 1 or 0, fields are separated by a space, and each
            ' column ends with a line break. For example, a non-null key column gives
            ' <IsKey>1</IsKey> and <AllowDBNull>0</AllowDBNull>.
            sResult &= EncloseTag("column", _
                EncloseTag("Name", sColName) & " " & _
                    EncloseTag("ColumnSize", sColSize) & " " & _
                    EncloseTag("AllowDBNull", IIf(bAllowDbNull, 1, 0)) & " " & _
                    EncloseTag("IsKey", IIf(bIsKey, 1, 0)) & " " & _
                    EncloseTag("IsAutoIncrement", IIf(bIsAutoInc, 1, 0)) & " " & _
                    EncloseTag("Type", sDataType)) & vbCrLf

        Next

        Return sResult
    End Function

    ''' <summary>
    ''' Wraps the value in an opening and closing tag as given, e.g. ("IsKey", "1") gives
    ''' &lt;IsKey&gt;1&lt;/IsKey&gt;.
    ''' </summary>
    Private Function EncloseTag(ByRef sName As String, ByVal sValue As String) As String
        Return "<" & sName & ">" & sValue & "</" & sName & ">"
    End Function

    ''' <summary>
    ''' Returns the rows of one Tables folder as an HTML table. DB2 and ORA read their catalogs with
    ''' columns aliased to TABLE_SCHEMA and TABLE_NAME, and the other kinds use dbm.GetSchemaTable
    ''' with views turned off, so the sort and the loop read the same two columns for every kind.
    ''' Row ids join the folder node id sId with the row position j.
    ''' </summary>
    Private Function GetTableList(ByVal sId As String) As String
        If Trim(sConnectionId) = "" Or sConnectionString = "" Then
            Return ""
        End If

        Dim sResult As New System.Text.StringBuilder
        sResult.Append("<div nowrap style='padding-left:10px;'>")

        sResult.Append("<table border=0>")

        Dim dbm As New DbManager(Application)
        Dim dt As DataTable
        Dim sql As String = ""

        Try
            If sDbName = "DB2" Then
                sql = "SELECT TABSCHEMA AS TABLE_SCHEMA, TABNAME AS TABLE_NAME " & _
                    "FROM SYSCAT.TABLES WHERE TABSCHEMA NOT LIKE 'SYS%' AND TYPE = 'T'"

                dt = dbm.GetTable(sql, sConnectionString, iConnectionType)

            ElseIf sDbName = "ORA" Then
                sql = "SELECT OWNER AS TABLE_SCHEMA, TABLE_NAME FROM ALL_TABLES"

                dt = dbm.GetTable(sql, sConnectionString, iConnectionType)

            Else
                dbm.bShowViews = False
                dt = dbm.GetSchemaTable(sConnectionString, iConnectionType, "")

            End If

        Catch ex As Exception
            ' A failure is returned as the fragment text in place of the table.
            Return Err.Description
        End Try

        ' For ORA the db value limits the list to one owner through sSchemaName, which the filter
        ' below reads.
        If sDbName = "ORA" AndAlso Request.QueryString("db") <> "" Then
            sSchemaName = Request.QueryString("db")
        End If

        Dim dv As New DataView(dt)
        ' The sort fixes the order, so j, used in every id and in the SelectTable/ExpandTable
        ' calls, stays the same across requests while the catalog is unchanged.
        dv.Sort = "TABLE_SCHEMA, TABLE_NAME"

        Dim sFullTableName As String
        Dim sTableName As String
        Dim sOnclickTable As String
        Dim j As Long
        ' j counts every row of the view, including rows the filter skips, so the ids written can
        ' have gaps.
        For j = 0 To dv.Count - 1
            Dim sSchemaTableName As String = dv(j)("TABLE_SCHEMA") & ""
            Dim sTblName As String = dv(j)("TABLE_NAME") & ""
            ' With no schema set every row is kept; otherwise only rows of that schema are kept,
            ' e.g. schema HR keeps HR.EMP but drops SCOTT.DEPT.
            If sSchemaName = "" Or sSchemaName = sSchemaTableName Then
                ' A blank or dbo schema is not shown: dbo.Orders appears as Orders and
                ' sales.Orders as sales.Orders. Under a schema filter only the bare name is shown,
                ' because every row shares that schema.
                If sSchemaTableName = "" Or sSchemaTableName = "dbo" Then
                    sFullTableName = sTblName
                Else
                    sFullTableName = sSchemaTableName & "." & sTblName
                End If

                If sSchemaName = "" Then
                    sTableName = sFullTableName
                Else
                    sTableName = sTblName
                End If

                sOnclickTable = " onclick='SelectTable(" & sId & "," & j & ")' " & _
                    "onmouseover='OverItem(this)' onmouseout='OutItem(this)' "

                ' Each table gets an expander row followed by a hidden trCols/tdCols row that
                ' holds its columns.
                sResult.Append("<tr><td>" & _
                    "<img id='imgExp" & sId & "_" & j & "' src='../images/plus.gif' width=12 height=10 border=0")
                sResult.Append(" onclick='ExpandTable(" & sId & "," & j & ")' style='cursor:pointer'></td>")
                sResult.Append("<td><img " & sOnclickTable & " src='../images/rolap/Dim.gif' width=17 height=18 border=0 " & _
                    "style='cursor: pointer;'></td>")
                sResult.Append("<td nowrap id='tdTbl" & sId & "_" & j & "' class=Hand " & sOnclickTable & ">" & Server.HtmlEncode(sTableName) & "</td></tr>" & vbCrLf)
                sResult.Append("<tr id=trCols" & sId & "_" & j & " style='display:none'><td></td><td></td>" & _
                    "<td id=tdCols" & sId & "_" & j & "></td></tr>" & vbCrLf)
            End If
        Next

        Return vbCrLf & sResult.ToString & "</table></div>"

    End Function

    ''' <summary>
    ''' Works like GetTableList but lists views only and gives them no column expander. DB2 reads
    ''' SYSCAT.TABLES entries of type V, and the other kinds use GetSchemaTable with both view flags
    ''' set.
    ''' </summary>
    Private Function GetViewList(ByVal sId As String) As String
        If Trim(sConnectionId) = "" Or sConnectionString = "" Then
            Return ""
        End If

        Dim sResult As New System.Text.StringBuilder
        sResult.Append("<div nowrap style='padding-left:25px;'>")

        sResult.Append("<table border=0>")

        Dim dbm As New DbManager(Application)
        Dim dt As DataTable
        Try
            If sDbName = "DB2" Then
                Dim sql As String
                sql = "SELECT TABSCHEMA AS TABLE_SCHEMA, TABNAME AS TABLE_NAME " & _
                    "FROM SYSCAT.TABLES WHERE TABSCHEMA NOT LIKE 'SYS%' AND TYPE = 'V'"

                dt = dbm.GetTable(sql, sConnectionString, iConnectionType)
            Else
                dbm.bShowViews = True
                dbm.bShowViewsOnly = True
                dt = dbm.GetSchemaTable(sConnectionString, iConnectionType, "")
            End If
        Catch ex As Exception
            Return Err.Description
        End Try

        ' Appending "" before Trim turns a missing db value into an empty string.
        Dim sRequestedDatabaseName As String = Trim(Request.QueryString("db") & "")
        If sDbName = "ORA" AndAlso sRequestedDatabaseName <> "" Then
            sSchemaName = sRequestedDatabaseName
        End If

        Dim dv As New DataView(dt)
        dv.Sort = "TABLE_SCHEMA, TABLE_NAME"

        Dim sFullTableName As String
        Dim sDisplayTableName As String
        Dim sOnclickTable As String
        Dim j As Long
        For j = 0 To dv.Count - 1
            Dim sSchemaTableName As String = dv(j)("TABLE_SCHEMA") & ""
            Dim sTblName As String = dv(j)("TABLE_NAME") & ""
            ' Same schema filter and naming rule as the table list: dbo or a blank schema is
            ' dropped, and only bare names are shown under a filter.
            If sSchemaName = "" Or sSchemaName = sSchemaTableName Then
                If sSchemaTableName = "" Or sSchemaTableName = "dbo" Then
                    sFullTableName = sTblName
                Else
                    sFullTableName = sSchemaTableName & "." & sTblName
                End If

                If sSchemaName = "" Then
                    sDisplayTableName = sFullTableName
                Else
                    sDisplayTableName = sTblName
                End If

                sOnclickTable = " onclick='SelectView(" & sId & "," & j & ")' " & _
                    "onmouseover='OverItem(this)' onmouseout='OutItem(this)' "

                sResult.Append("<tr><td>" & _
                    "<img " & sOnclickTable & " src='../images/table_sql_view.gif' width=16 height=16 border=0 " & _
                    "style='cursor: pointer;'></td>")
                sResult.Append("<td nowrap id='tdView" & sId & "_" & j & "' class=Hand " & sOnclickTable & ">" & Server.HtmlEncode(sDisplayTableName) & "</td></tr>" & vbCrLf)
            End If
        Next

        Return vbCrLf & sResult.ToString & "</table></div>"

    End Function

    ''' <summary>
    ''' ORA uses the schema name. The other kinds read Initial Catalog from the connection values,
    ''' falling back to Database when that is empty.
    ''' </summary>
    Private Function GetDatabaseName() As String
        If sDbName = "ORA" Then
            Return sSchemaName
        Else
            Dim sDatabase As String = GetConnectionStringValue("Initial Catalog")
            If sDatabase = "" Then
                sDatabase = GetConnectionStringValue("Database")
            End If
            Return sDatabase
        End If

    End Function

    ''' <summary>
    ''' Lists the procedures of one folder. SQL Server reads sysobjects procedures whose category is
    ''' 0, with a schema column. DB2 returns schema-qualified names outside its system schemas.
    ''' MySql lists procedures with a Db column, which is filtered below. ORA lists the procedures
    ''' of one owner.
    ''' </summary>
    Private Function GetSpList(ByVal sId As String) As String
        If Trim(sConnectionId) = "" Or sConnectionString = "" Then
            Return ""
        End If

        Dim dbm As New DbManager(Application)

        Dim sResult As New System.Text.StringBuilder
        sResult.Append("<div nowrap style='padding-left:25px;'>")

        sResult.Append("<table border=0>")
        Dim sql As String = ""
        If Left(sDbName, 3) = "SQL" Then

            ' SQL2000 resolves the owner with USER_NAME(uid) and later versions with
            ' schema_name(uid); both are aliased as ROUTINE_SCHEMA for the sort and the loop.
            Dim sSchemaField As String = "schema_name"
            If sDbName = "SQL2000" Then
                sSchemaField = "USER_NAME"
            End If

            sql = "Select name, " & sSchemaField & "(uid) as ROUTINE_SCHEMA from dbo.sysobjects " & _
                "where type = 'P' and category = 0"

        ElseIf sDbName = "DB2" Then
            sql = "select CONCAT(CONCAT(PROCSCHEMA,'.'), PROCNAME) as name  " & _
                "from SYSCAT.PROCEDURES  " & _
                "where NOT PROCSCHEMA IN ('SYSCAT', 'SYSIBM', 'SYSIBMADM', 'SYSSTAT', 'SYSTOOLS','SYSPROC','SYSFUN')  " & _
                "ORDER BY PROCSCHEMA, PROCNAME"

        ElseIf sDbName = "MySql" Then
            sql = "SHOW PROCEDURE STATUS"

        ElseIf sDbName = "ORA" Then
            ' PROCEDURE_NAME IS NULL keeps one row per object rather than one per subprogram.
            sql = "select OBJECT_NAME as name from all_procedures " & _
                "where PROCEDURE_NAME IS NULL AND owner = '" & dbm.PadColumnName(sDatabaseName, sDbName, False) & "' " & _
                "ORDER BY OBJECT_NAME"

        End If

        ' Kinds with no query here return an empty fragment.
        If sql = "" Then
            Return ""
        End If

        Dim dt As DataTable = dbm.GetTable(sql, sConnectionString, iConnectionType)
        Dim dv As New DataView(dt)
        ' Only SQL and MySql results are sorted here; DB2 and ORA keep the order given by their
        ' query's ORDER BY.
        If Left(sDbName, 3) = "SQL" Then
            dv.Sort = "ROUTINE_SCHEMA, name"
        ElseIf sDbName = "MySql" Then
            dv.Sort = "name"
            ' The Db filter narrows the list to the requested database, with single quotes doubled
            ' for the filter expression, e.g. O'Hara becomes O''Hara.
            Dim sRequestedDatabaseName As String = Trim(Request.QueryString("db") & "")
            If sRequestedDatabaseName <> "" Then
                dv.RowFilter = "Db = '" & Replace(sRequestedDatabaseName, "'", "''") & "'"
            End If
        End If

        Dim sFullProcName As String
        Dim sProcName As String
        Dim sSchemaProcName As String
        Dim sOnclickTable As String
        Dim j As Long
        For j = 0 To dv.Count - 1
            sProcName = dv(j)("name") & ""
            sSchemaProcName = ""
            If Left(sDbName, 3) = "SQL" Then
                sSchemaProcName = Trim(dv(j)("ROUTINE_SCHEMA") & "")
            End If

            sFullProcName = sProcName
            ' ORA rows skip the schema filter because the query already limits them by owner. The
            ' other non-SQL kinds have no schema value, so their rows appear only when sSchemaName
            ' is empty.
            If sSchemaName = "" OrElse sSchemaName = sSchemaProcName OrElse sDbName = "ORA" Then
                ' A name is qualified only in an unfiltered list and never with dbo, e.g.
                ' sales.GetOrders but plain GetCustomers under dbo.
                If sSchemaName = "" AndAlso sSchemaProcName <> "" AndAlso sSchemaProcName <> "dbo" AndAlso sDbName <> "ORA" Then
                    sFullProcName = sSchemaProcName & "." & sProcName
                End If

                sOnclickTable = " onclick='SelectSp(" & sId & "," & j & ")' " & _
                    "onmouseover='OverItem(this)' onmouseout='OutItem(this)' "

                sResult.Append("<tr><td>" & _
                    "<img " & sOnclickTable & " src='../images/data_scroll.gif' width=16 height=16 border=0 " & _
                    "style='cursor: pointer;'></td>")
                sResult.Append("<td nowrap id='tdSp" & sId & "_" & j & "' class=Hand " & sOnclickTable & ">" & Server.HtmlEncode(sFullProcName) & "</td></tr>" & vbCrLf)
            End If

        Next

        dv.Dispose()
        dt.Dispose()

        Return vbCrLf & sResult.ToString & "</table></div>"
    End Function

    ''' <summary>
    ''' Lists the functions of one folder. SQL Server returns scalar (FN) and table-valued (TF)
    ''' functions together with the type used to choose the icon, ORA reads functions of the
    ''' requested owner, DB2 returns schema-qualified names outside its system schemas, and MySql
    ''' lists functions with a Db column that is filtered below.
    ''' </summary>
    Private Function GetFunctionsList(ByVal sId As String) As String
        If Trim(sConnectionId) = "" Or sConnectionString = "" Then
            Return ""
        End If

        Dim sRequestedDatabaseName As String = Trim(Request.QueryString("db") & "")
        Dim dbm As New DbManager(Application)

        Dim sResult As New System.Text.StringBuilder
        sResult.Append("<div nowrap style='padding-left:25px;'>")

        sResult.Append("<table border=0>")
        Dim sql As String = ""
        If Left(sDbName, 3) = "SQL" Then

            Dim sSchemaField As String = "schema_name"
            If sDbName = "SQL2000" Then
                sSchemaField = "USER_NAME"
            End If

            sql = "Select name, type, " & sSchemaField & "(uid) as ROUTINE_SCHEMA from dbo.sysobjects " & _
                "where type in ('FN', 'TF')"

        ElseIf sDbName = "ORA" Then
            ' The owner is the db value with single quotes doubled, the same quoting used in the
            ' MySql filter.
            sql = "select OBJECT_NAME as name from dba_objects " & _
                "where object_type = 'FUNCTION' and owner = '" & Replace(sRequestedDatabaseName, "'", "''") & "'"

        ElseIf sDbName = "DB2" Then
            sql = "select CONCAT(CONCAT(ROUTINESCHEMA,'.'), ROUTINENAME) as name from SYSCAT.ROUTINES " & _
                "where NOT ROUTINESCHEMA IN ('SYSCAT', 'SYSIBM', 'SYSIBMADM', 'SYSSTAT', 'SYSTOOLS','SYSPROC','SYSFUN') and ROUTINETYPE = 'F' " & _
                "order by ROUTINESCHEMA, ROUTINENAME"

            ' ROUTINETYPE= 
            ' - F = Function (not table function). 
            ' - S = A specific function that cannot be invoked directly. Only the unique function name is shown in ROUTINENAME.

        ElseIf sDbName = "MySql" Then
            sql = "SHOW FUNCTION STATUS"

        End If

        If sql = "" Then
            Return ""
        End If

        Dim dt As DataTable = dbm.GetTable(sql, sConnectionString, iConnectionType)
        Dim dv As New DataView(dt)
        If Left(sDbName, 3) = "SQL" Then
            dv.Sort = "ROUTINE_SCHEMA, name"
        ElseIf sDbName = "MySql" Then
            dv.Sort = "name"

            If sRequestedDatabaseName <> "" Then
                dv.RowFilter = "Db = '" & Replace(sRequestedDatabaseName, "'", "''") & "'"
            End If
        End If

        Dim sFullProcName As String
        Dim sProcName As String
        Dim sFuncType As String
        Dim sSchemaProcName As String
        Dim sOnclickTable As String
        Dim j As Long
        For j = 0 To dv.Count - 1
            sSchemaProcName = ""
            sProcName = ""
            sFuncType = ""
            ' Only SQL rows carry a schema and a type; the other kinds read just the name, so they
            ' are shown without a schema and with Function.gif.
            If Left(sDbName, 3) = "SQL" Then
                sSchemaProcName = Trim(dv(j)("ROUTINE_SCHEMA") & "")
                sProcName = dv(j)("name") & ""
                sFuncType = dv(j)("type") & ""
            ElseIf sDbName = "MySql" OrElse sDbName = "ORA" OrElse sDbName = "DB2" Then
                sProcName = dv(j)("name") & ""
            End If

            sFullProcName = sProcName
            If sDbName = "ORA" Or sSchemaName = "" Or sSchemaName = sSchemaProcName Then

                ' Unlike GetSpList, ORA is not tested here, but ORA rows have no schema, so their
                ' names stay bare anyway.
                If sSchemaName = "" AndAlso sSchemaProcName <> "" AndAlso sSchemaProcName <> "dbo" Then
                    sFullProcName = sSchemaProcName & "." & sProcName
                End If
                'TF
                Dim sImgFunc As String = IIf(sFuncType = "TF", "TableFunction.gif", "Function.gif")

                sOnclickTable = " onclick='SelectFunction(" & sId & "," & j & ")' " & _
                    "onmouseover='OverItem(this)' onmouseout='OutItem(this)' "

                sResult.Append("<tr><td>" & _
                    "<img " & sOnclickTable & " src='../images/" & sImgFunc & "' width=16 height=16 " & _
                    "border=0 style='cursor: pointer;'></td>")
                sResult.Append("<td nowrap id='tdFn" & sId & "_" & j & "' class=Hand " & sOnclickTable & ">" & Server.HtmlEncode(sFullProcName) & "</td></tr>" & vbCrLf)
            End If
        Next

        dv.Dispose()
        dt.Dispose()

        Return vbCrLf & sResult.ToString & "</table></div>"

    End Function

    ''' <summary>
    ''' Lists the triggers of one folder. SQL Server reads sysobjects with xtype TR, DB2 reads
    ''' SYSCAT.TRIGGERS with the table schema as ROUTINE_SCHEMA, MySql uses SHOW TRIGGERS, and ORA
    ''' reads dba_triggers for the requested owner. Each kind's name column is read separately in
    ''' the loop.
    ''' </summary>
    Private Function GetTriggersList(ByVal sId As String) As String
        If Trim(sConnectionId) = "" Or sConnectionString = "" Then
            Return ""
        End If

        Dim sRequestedDatabaseName As String = Trim(Request.QueryString("db") & "")
        Dim dbm As New DbManager(Application)

        Dim sResult As New System.Text.StringBuilder
        sResult.Append("<div nowrap style='padding-left:25px;'>")

        sResult.Append("<table border=0>")
        Dim sql As String = ""
        If Left(sDbName, 3) = "SQL" Then

            Dim sSchemaField As String = "schema_name"
            If sDbName = "SQL2000" Then
                sSchemaField = "USER_NAME"
            End If

            sql = "Select name, " & sSchemaField & "(uid) as ROUTINE_SCHEMA from dbo.sysobjects " & _
                "where xtype = 'TR'"

        ElseIf sDbName = "ORA" Then
            sql = "select trigger_name from dba_triggers where owner = '" & Replace(sRequestedDatabaseName, "'", "''") & "'"

        ElseIf sDbName = "DB2" Then
            ' The vbTab characters only separate SQL words.
            sql = "select TRIGNAME AS name, TABSCHEMA AS ROUTINE_SCHEMA from" & vbTab & _
                "SYSCAT.TRIGGERS  where" & vbTab & "TABSCHEMA NOT LIKE 'SYS%'"

        ElseIf sDbName = "MySql" Then
            sql = "SHOW TRIGGERS"

        End If

        If sql = "" Then
            Return ""
        End If

        Dim dt As DataTable = dbm.GetTable(sql, sConnectionString, iConnectionType)
        Dim dv As New DataView(dt)
        If Left(sDbName, 3) = "SQL" Then
            dv.Sort = "ROUTINE_SCHEMA, name"
        ElseIf sDbName = "MySql" Then
            ' MySql names its column Trigger. DB2 and ORA rows keep the order the query returns.
            dv.Sort = "Trigger"
        End If

        Dim sFullProcName As String
        Dim sProcName As String
        Dim sSchemaProcName As String
        Dim sOnclickTable As String
        Dim j As Long
        For j = 0 To dv.Count - 1
            sSchemaProcName = ""
            sProcName = ""
            ' DB2 triggers carry a schema, so unlike DB2 procedures and functions they are
            ' qualified and filtered by sSchemaName like SQL rows.
            If Left(sDbName, 3) = "SQL" OrElse sDbName = "DB2" Then
                sSchemaProcName = Trim(dv(j)("ROUTINE_SCHEMA") & "")
                sProcName = dv(j)("name") & ""
            ElseIf sDbName = "MySql" Then
                sProcName = dv(j)("Trigger") & ""
            ElseIf sDbName = "ORA" Then
                sProcName = dv(j)("trigger_name") & ""
            End If

            sFullProcName = sProcName
            If sDbName = "ORA" Or sSchemaName = "" Or sSchemaName = sSchemaProcName Then
                If sSchemaName = "" AndAlso sSchemaProcName <> "" AndAlso sSchemaProcName <> "dbo" Then
                    sFullProcName = sSchemaProcName & "." & sProcName
                End If

                sOnclickTable = " onclick='SelectTrigger(" & sId & "," & j & ")' " & _
                    "onmouseover='OverItem(this)' onmouseout='OutItem(this)' "

                sResult.Append("<tr><td>" & _
                    "<img " & sOnclickTable & " src='../images/Trigger.gif' width=17 height=16 border=0 " & _
                    "style='cursor: pointer;'></td>")
                sResult.Append("<td nowrap id='tdTr" & sId & "_" & j & "' class=Hand " & sOnclickTable & ">" & Server.HtmlEncode(sFullProcName) & "</td></tr>" & vbCrLf)
            End If
        Next

        dv.Dispose()
        dt.Dispose()

        Return vbCrLf & sResult.ToString & "</table></div>"

    End Function

    ''' <summary>
    ''' SQL Server uses sp_helpuser, which reports a UserName column; MySql takes distinct grantees
    ''' aliased to UserName. Other kinds return an empty fragment. MySql names are trimmed by
    ''' PadMySqlUser before the duplicate check, and the built-in dbo, sys and INFORMATION_SCHEMA
    ''' names are skipped.
    ''' </summary>
    Private Function GetUserList(ByVal sId As String) As String
        If Trim(sConnectionId) = "" Or sConnectionString = "" Then
            Return ""
        End If

        Dim sResult As New System.Text.StringBuilder
        sResult.Append("<div nowrap style='padding-left:25px;'>")

        sResult.Append("<table border=0>")
        Dim sql As String = ""
        If Left(sDbName, 3) = "SQL" Then
            sql = "sp_helpuser"
        ElseIf sDbName = "MySql" Then
            sql = "select DISTINCT GRANTEE as UserName from INFORMATION_SCHEMA.USER_PRIVILEGES"
        End If

        If sql = "" Then
            Return ""
        End If

        Dim existingHash As New Hashtable
        Dim dbm As New DbManager(Application)
        Dim dt As DataTable = dbm.GetTable(sql, sConnectionString, iConnectionType)
        Dim dv As New DataView(dt)
        dv.Sort = "UserName"

        Dim sUserName As String
        Dim sOnclickTable As String
        Dim j As Long
        For j = 0 To dv.Count - 1
            sUserName = dv(j)("UserName") & ""
            If sDbName = "MySql" Then
                sUserName = PadMySqlUser(sUserName)
            End If

            ' Duplicates arise, for example, when the MySql grantees 'app'@'localhost' and
            ' 'app'@'%' both reduce to app. Only the first is shown, keeping its own j.
            If Not existingHash.ContainsKey(sUserName) AndAlso sUserName <> "dbo" AndAlso sUserName <> "sys" AndAlso sUserName <> "INFORMATION_SCHEMA" Then
                existingHash.Add(sUserName, True)

                sOnclickTable = " onclick='SelectUser(" & sId & "," & j & ")' " & _
                    "onmouseover='OverItem(this)' onmouseout='OutItem(this)' "

                sResult.Append("<tr><td>" & _
                    "<img " & sOnclickTable & " src='../images/ext/person1.gif' border='0' width=16 height=16 border=0 style='cursor: pointer;'></td>")
                sResult.Append("<td nowrap id='tdUser" & sId & "_" & j & "' class=Hand " & sOnclickTable & ">" & Server.HtmlEncode(sUserName) & "</td></tr>" & vbCrLf)
            End If
        Next

        dv.Dispose()
        dt.Dispose()

        Return vbCrLf & sResult.ToString & "</table></div>"
    End Function

    ''' <summary>
    ''' Cuts the name at its first @ and removes single quotes, e.g. 'app'@'localhost' becomes app.
    ''' A name with no @ only loses its quotes.
    ''' </summary>
    Private Function PadMySqlUser(ByVal sName As String) As String
        Dim p As Integer = sName.IndexOf("@")
        If p <> -1 Then
            sName = Left(sName, p)
        End If

        Return Replace(sName, "'", "")
    End Function

    ''' <summary>
    ''' SQL Server uses sp_helprole, and DB2 reads SYSCAT.ROLES without the roles named SYSROLE_%.
    ''' Both are sorted by RoleName, and other kinds return an empty fragment.
    ''' </summary>
    Private Function GetRoleList(ByVal sId As String) As String
        If Trim(sConnectionId) = "" Or sConnectionString = "" Then
            Return ""
        End If

        Dim sResult As New System.Text.StringBuilder
        sResult.Append("<div nowrap style='padding-left:25px;'>")

        sResult.Append("<table border=0>")
        Dim sql As String = ""
        If Left(sDbName, 3) = "SQL" Then
            sql = "sp_helprole"
        ElseIf sDbName = "DB2" Then
            sql = "select RoleName from SYSCAT.ROLES WHERE NOT ROLENAME LIKE 'SYSROLE_%'"
        End If

        If sql = "" Then
            Return ""
        End If

        Dim dbm As New DbManager(Application)
        Dim dt As DataTable = dbm.GetTable(sql, sConnectionString, iConnectionType)
        Dim dv As New DataView(dt)
        dv.Sort = "RoleName"

        Dim sRoleName As String
        Dim sOnclickTable As String
        Dim j As Long
        For j = 0 To dv.Count - 1
            sRoleName = dv(j)("RoleName") & ""

            sOnclickTable = " onclick='SelectRole(" & sId & "," & j & ")' " & _
                "onmouseover='OverItem(this)' onmouseout='OutItem(this)' "

            sResult.Append("<tr><td>" & _
                "<img " & sOnclickTable & " src='../images/ext/men.gif' border='0' width=16 height=16 border=0 style='cursor: pointer;'></td>")
            sResult.Append("<td nowrap id='tdRole" & sId & "_" & j & "' class=Hand " & sOnclickTable & ">" & Server.HtmlEncode(sRoleName) & "</td></tr>" & vbCrLf)
        Next

        dv.Dispose()
        dt.Dispose()

        Return vbCrLf & sResult.ToString & "</table></div>"
    End Function

    ''' <summary>
    ''' Lists server-level logins for the Logins folder. They belong to no database node, so the ids
    ''' are tdLogin{j} and the calls SelectLogin(j) carry no node id. SQL Server skips names
    ''' starting with ## and sorts in its query, ORA lists ALL_USERS, and MySql grantees are trimmed
    ''' by PadMySqlUser but not deduplicated, unlike GetUserList.
    ''' </summary>
    Private Function GetLoginList() As String
        If Trim(sConnectionId) = "" Or sConnectionString = "" Then
            Return ""
        End If

        Dim sResult As New System.Text.StringBuilder
        sResult.Append("<div nowrap style='padding-left:25px;'>")

        sResult.Append("<table border=0>")
        Dim sql As String = ""
        If Left(sDbName, 3) = "SQL" Then
            sql = "SELECT name FROM master.dbo.syslogins where substring(name,1,2) <> '##' order by name"
        ElseIf sDbName = "ORA" Then
            sql = "select USERNAME AS name from ALL_USERS"
        ElseIf sDbName = "MySql" Then
            sql = "select DISTINCT GRANTEE as name from INFORMATION_SCHEMA.USER_PRIVILEGES"
        End If

        If sql = "" Then
            Return ""
        End If

        Dim dbm As New DbManager(Application)
        Dim dt As DataTable = dbm.GetTable(sql, sConnectionString, iConnectionType)
        Dim dv As New DataView(dt)

        Dim sLoginName As String
        Dim sOnclickTable As String
        Dim j As Long
        For j = 0 To dv.Count - 1
            sLoginName = dv(j)("name") & ""

            If sDbName = "MySql" Then
                sLoginName = PadMySqlUser(sLoginName)
            End If

            sOnclickTable = " onclick='SelectLogin(" & j & ")' " & _
                "onmouseover='OverItem(this)' onmouseout='OutItem(this)' "

            sResult.Append("<tr><td>" & _
                "<img " & sOnclickTable & " src='../images/ext/person2.gif' border='0' width=16 height=16 style='cursor: pointer;'></td>")
            sResult.Append("<td nowrap id='tdLogin" & j & "' class=Hand " & sOnclickTable & ">" & Server.HtmlEncode(sLoginName) & "</td></tr>" & vbCrLf)
        Next

        dv.Dispose()
        dt.Dispose()

        Return vbCrLf & sResult.ToString & "</table></div>"
    End Function

End Class
