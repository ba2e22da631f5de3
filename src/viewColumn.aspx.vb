' Renders an HTML table of each distinct value in one column, with how many rows hold it, capped
' at 1000 rows. Page_Load stores the table, column and connection from the query string and sets
' up the connection details. GetColumnTable then builds the grouped query and adds engine-specific
' ordering and row limits. It writes the rows straight to the response, with sort links built by
' GetBaseUrl.
Imports System.Data
Imports System.Math

Public Class viewColumn
	Inherits DbAdminBase
	Private sColumnName As String = ""

	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Put user code to initialize the page here
		RestoreSession(False, True)
		sTableName = Request.QueryString("table")
		sConnectionId = Request.QueryString("connectionId")
		sColumnName = Request.QueryString("column")
		SetConnection()
		' retrieve connection string and db name
		UpdateConnectionStringDb()
	End Sub

	Public Sub GetColumnTable()
		' Nothing is written unless connection, table and column are all non-blank.
		If Trim(sConnectionId) = "" Or Trim(sTableName) = "" Or Trim(sColumnName) = "" Then
			Exit Sub
		End If
		' sSort only decides which header shows the sort icon. The query checks the sort parameter
		' itself, so any value other than Name orders by count descending.
		Dim sSort As String = "DCount"
		If Request.QueryString("sort") <> "" Then
			sSort = Request.QueryString("sort")
		End If

		Dim sCol As String = QuoteName(sColumnName)
		Dim sSql As String = "select " & sCol & " AS Name, count(*) AS DCount" & _
		   " from " & QuoteName(sTableName) & _
		   " group by " & sCol

		' sort
		If sDbName = "MySql" Then
			If (Request.QueryString("sort") = "Name") Then
				sSql = sSql & " ORDER BY " & sCol
			Else
				' MySql orders by the count's column position instead of repeating the aggregate.
				sSql = sSql & " ORDER BY 2 DESC"
			End If
		Else
			If (Request.QueryString("sort") = "Name") Then
				sSql = sSql & " ORDER BY " & sCol
			Else
				sSql = sSql & " ORDER BY count(*) DESC"
			End If
		End If

		' limit
		Dim iLimit As Integer = 1000
		If (sDbName = "ORA") Then
			sSql = "SELECT * FROM (" & sSql & ") WHERE rownum <= " & iLimit
		ElseIf (sDbName = "DB2") Then
			sSql = sSql & vbCrLf & " fetch first " & iLimit & " rows only"
		ElseIf (sDbName = "MySql") Then
			sSql = sSql & vbCrLf & " LIMIT " & iLimit
		ElseIf (Left(sDbName, 3) = "SQL") Then
			' SQL engines need TOP right after SELECT, so the query is rebuilt here, and the ORDER
			' BY lost in the rebuild is added again below.
			sSql = "select TOP " & iLimit & " " & sCol & " AS Name, count(*) AS DCount" & _
			   " from " & QuoteName(sTableName) & _
			   " group by " & sCol
		End If
		' Oracle is ordered inside the rownum filter, so the cap keeps the first rows of that order.
		If (Left(sDbName, 3) = "SQL") Then
			If (Request.QueryString("sort") = "Name") Then
				sSql = sSql & " ORDER BY " & sCol
			Else
				sSql = sSql & " ORDER BY 2 DESC"
			End If
		End If

		Dim oDataReader As New GenericDataReader(Application)
		Try
			oDataReader.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
		Catch ex As Exception
			Response.Write("Unable to analyze column: " & Server.HtmlEncode(sCol) & "<br>" & Server.HtmlEncode(ex.Message))
			Exit Sub
		End Try
		Response.Write("<table border=0 cellspacing=1>")
		Response.Write("<tr>")
		Response.Write("<th><a href='?" & GetBaseUrl() & "&sort=Name'>Value</a> " & GetSortIcon("Name", sSort) & " </th>")
		Response.Write("<th><a href='?" & GetBaseUrl() & "&sort=DCount'>Distinct Count</a> " & GetSortIcon("DCount", sSort) & "</th>")
		Response.Write("</tr>" & vbCrLf)
		Dim sClass As String = ""
		Dim iRows As Long = 0
		While oDataReader.Read()
			iRows = iRows + 1
			' Engines with no limit clause, such as JET, can return more rows. Those rows are
			' still read, but only the first 1000 are written.
			If (iRows <= iLimit) Then
				Response.Write("<tr " & sClass & ">")
				Response.Write("<td>" & Server.HtmlEncode(oDataReader.GetValue(oDataReader.GetOrdinal("Name")) & "") & "</td>")
				Response.Write("<td align=right>" & FormatNumber(oDataReader.GetValue(oDataReader.GetOrdinal("DCount")), 0) & "</td>")
				Response.Write("</tr>" & vbCrLf)
				' Alternates the Shade class so that every other row is shaded.
				If (sClass = "") Then
					sClass = " class=Shade"
				Else
					sClass = ""
				End If
			End If
		End While
		oDataReader.Close()
		Response.Write("</table>")
	End Sub
	''' <summary>
	''' Builds a query string carrying the current connection, table, column and database, each
	''' URL-encoded, so the sort links reopen the same view.
	''' </summary>
	Private Function GetBaseUrl() As String
		Return "connectionId=" & Server.UrlEncode(sConnectionId) & "&table=" & Server.UrlEncode(sTableName) & "&column=" & Server.UrlEncode(sColumnName) & "&db=" & Server.UrlEncode(sDatabaseName)
	End Function
End Class
