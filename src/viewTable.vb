Imports System.Web
Imports System.Web.SessionState
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.text
''' <summary>
''' Show table columns
''' </summary>
Public Class viewTable
    Inherits DbAnalyzerBase


    ''' <summary>
    ''' Shows each column of one table with its distinct count, minimum and maximum, sortable by
    ''' query string. Page_Load takes the table and connection id and retargets the connection to
    ''' the request's database. GetColumnsTable normalizes the table name and reads the column list
    ''' from a query that returns no data. It then runs aggregate queries per column, with a
    ''' separate path for Jet, and collects the results in a DataTable. SortView orders that table
    ''' and ShowColumnsTable writes it, with links to a per-column statistics page. GetBackUrl and
    ''' GetBaseUrl carry connectionId, table and db in their links.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(False, True)
        sTableName = Request.QueryString("table")
        sConnectionId = Request.QueryString("connectionId")
        'Get Connection information
        SetConnection()
        ' Point the connection at the request's database
        UpdateConnectionStringDb()

    End Sub

    Public Function GetBackUrl() As String
        ' Each value is URL-encoded so that names with spaces or ampersands survive the round
        ' trip.
        Return "viewTable.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&table=" & Server.UrlEncode(sTableName) & "&db=" & Server.UrlEncode(sDatabaseName)
    End Function
    ''' <summary>
    ''' Get columns names
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GetColumnsTable()

        ' Unlike the security page, a blank database does not stop the output here.
        If Trim(sConnectionId) = "" Or Trim(sTableName) = "" Then
            Exit Sub
        End If
        ' Get Table content
        Dim myDbManager As New DbManager(Application)
        ' Does table have catalog.schema.name format
        sTableName = myDbManager.PadColumnName(sTableName, sDbName, False)
        ' PadColumnName runs first. An Oracle name without a dot is then prefixed with the
        ' database, so "EMP" in "HR" becomes "HR.EMP".
        If sDbName = "ORA" And sTableName.IndexOf(".") = -1 Then
            sTableName = sDatabaseName & "." & sTableName
        End If
        ' The quoted name is reused in every per-column query below.
        Dim sSqlTable As String = QuoteName(sTableName)


        ' generate DataTable which has only Name, DCount, DMin,DMax
        Dim myDataTable As New DataTable
        myDataTable.Columns.Add(New DataColumn("Name"))
        ' Only DCount is typed (Int64), so it sorts numerically. DMin and DMax are string columns,
        ' so "10" sorts before "9".
        myDataTable.Columns.Add("DCount", Type.GetType("System.Int64"))
        myDataTable.Columns.Add(New DataColumn("DMin"))
        myDataTable.Columns.Add(New DataColumn("DMax"))
        ' use tableinfo to pull column names
        Dim mySql As String = "select * from " & sSqlTable & " where 0=1"
        ' The 0=1 filter returns no data; each row read here carries a ColumnName, one per table
        ' column.
        Dim myDataRows As DataRowCollection = myDbManager.GetDataRowCollection(mySql, sConnectionString, iConnectionType)
        Dim iDx As Integer
        Dim sColumnName As String
        Dim oRow As DataRow
        Dim iCount As Long
        Dim sDMin As String
        Dim sDMax As String
        For iDx = 0 To myDataRows.Count - 1
            ' pad column name only in Jet
            sColumnName = myDbManager.PadColumnName(myDataRows(iDx).Item("ColumnName"), sDbName, False)
            ' These defaults remain when a query fails, because the exceptions are swallowed; the
            ' page then shows -1 and blank min/max.
            iCount = -1
            sDMin = ""
            sDMax = ""
            ' For Jet, min/max and the distinct count are fetched by two separate queries.
            If sDbName = "JET" Then
                ' for Jet, distinct count does not work, do min/max and count separately
                mySql = "select min(" & sColumnName & ") AS DMin, max(" & sColumnName & ") AS DMax from " & sSqlTable
                Try
                    Dim myDataReader As New GenericDataReader(Application)
                    myDataReader.SetCommonDataReader(mySql, sConnectionString, iConnectionType)
                    If myDataReader.Read = True Then
                        sDMin = myDataReader.GetValue(myDataReader.GetOrdinal("DMin"))
                        sDMax = myDataReader.GetValue(myDataReader.GetOrdinal("DMax"))

                    End If
                    myDataReader.Close()
                Catch ex As Exception
                End Try
                ' Counts the distinct values by counting the rows of a DISTINCT subquery.
                mySql = "select count (*) from (SELECT distinct " & sColumnName & " from " & sSqlTable & ")"
                Try
                    iCount = myDbManager.GetSingleSqlValue(mySql, sConnectionString, iConnectionType)
                Catch ex As Exception
                End Try

            Else
                ' Other databases get all three figures from one query per column.
                mySql = "select count(distinct " & sColumnName & ") AS DCount, min(" & sColumnName & ") AS DMin, max(" & sColumnName & ") AS DMax from " & sSqlTable
                Try

                    Dim myDataReader As New GenericDataReader(Application)
                    myDataReader.SetCommonDataReader(mySql, sConnectionString, iConnectionType)
                    If myDataReader.Read = True Then
                        iCount = myDataReader.GetValue(myDataReader.GetOrdinal("DCount"))
                        sDMin = myDataReader.GetValue(myDataReader.GetOrdinal("DMin"))
                        sDMax = myDataReader.GetValue(myDataReader.GetOrdinal("DMax"))

                    End If
                    myDataReader.Close()
                Catch ex As Exception
                End Try

            End If
            ' A row is added for every column, even when its queries failed.
            oRow = myDataTable.NewRow
            oRow.Item("Name") = sColumnName
            oRow.Item("DCount") = iCount
            oRow.Item("DMin") = sDMin
            oRow.Item("DMax") = sDMax
            myDataTable.Rows.Add(oRow)
        Next iDx
        Dim oDataView As New DataView(myDataTable)
        SortView(oDataView)
        ShowColumnsTable(oDataView)
    End Sub


    ''' <summary>
    ''' Name sorts ascending and any other sort column sorts descending. The default is DCount DESC,
    ''' the same default that ShowColumnsTable uses for its sort icon.
    ''' </summary>
    Private Sub SortView(ByRef oDataView As DataView)

        If Request.QueryString("sort") = "Name" Then
            oDataView.Sort = Request.QueryString("sort")
        ElseIf Request.QueryString("sort") <> "" Then
            oDataView.Sort = Request.QueryString("sort") & " DESC"
        Else
            oDataView.Sort = "DCount DESC"
        End If
    End Sub

    Private Function GetBaseUrl() As String
        ' Returns only the query part, without ?, so the header links can append their own sort
        ' parameter.
        Return "connectionId=" & Server.UrlEncode(sConnectionId) & "&table=" & Server.UrlEncode(sTableName) & "&db=" & Server.UrlEncode(sDatabaseName)
    End Function


    Private Sub ShowColumnsTable(ByRef oDataView As DataView)
        Dim sSort As String
        ' Must stay in step with SortView's default so that the icon marks the column actually
        ' sorted.
        sSort = "DCount"

        If Request.QueryString("sort") <> "" Then
            sSort = Request.QueryString("sort")
        End If
        Response.Write("<table border=0 cellspacing=1>")
        Response.Write("<tr>")
        Response.Write("<th><a href='?" & GetBaseUrl() & "&sort=Name'>Column Name</a> " & GetSortIcon("Name", sSort) & " </th>")
        Response.Write("<th><a href='?" & GetBaseUrl() & "&sort=DCount'>Distinct Count</a> " & GetSortIcon("DCount", sSort) & "</th>")
        Response.Write("<th><a href='?" & GetBaseUrl() & "&sort=DMin'>Min</a> " & GetSortIcon("DMin", sSort) & "</th>")
        Response.Write("<th><a href='?" & GetBaseUrl() & "&sort=DMax'>Max</a> " & GetSortIcon("DMax", sSort) & "</th>")
        Response.Write("</tr>" & vbCrLf)
        Dim sClass As String
        sClass = ""
        Dim iDx As Long
        Dim sColumnName As String
        For iDx = 0 To oDataView.Count - 1
            Response.Write("<tr " & sClass & ">")
            sColumnName = oDataView(iDx).Item("Name")
            ' The link targets _parent, so the column statistics page replaces the enclosing page
            ' rather than this frame.
            Response.Write("<td><a target=_parent href='viewColumnStat.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&table=" & Server.UrlEncode(sTableName) & "&db=" & Server.UrlEncode(sDatabaseName) & "&column=" & Server.UrlEncode(sColumnName) & "'>" & Server.HtmlEncode(sColumnName) & "</a></td>")
            ' A failed count shows here as -1.
            Response.Write("<td align=right>" & FormatNumber(oDataView(iDx).Item("DCount"), 0) & "</td>")
            Response.Write("<td align=right>" & Server.HtmlEncode(oDataView(iDx).Item("DMin") & "") & "</td>")
            Response.Write("<td align=right>" & Server.HtmlEncode(oDataView(iDx).Item("DMax") & "") & "</td>")
            Response.Write("</tr>" & vbCrLf)
            If sClass = "" Then
                sClass = " class=Shade"
            Else
                sClass = ""
            End If
        Next iDx
        Response.Write("</table>")
    End Sub


End Class
