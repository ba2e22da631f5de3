''' <summary>
''' Renders an admin view of one database table's columns and indexes as HTML written straight to
''' the response. Page_Load must run first: it restores the session, reads the table name and
''' connection id from the query string and sets up the connection. GetColumnsTable and
''' GetIndexTable then pick an engine-specific renderer from sDbName, and each renderer queries
''' catalog views (or ADOX for JET). Each row's element ids, hidden field and delete handler share
''' one running number. Key flags come from GetTableKeyColumns, which also adds to iPrimaryKeyCount;
''' that count is emitted into each column link and into a closing script block.
''' </summary>
Public Class DbAdminViewTable
	Inherits DbAdminBase
	''' <summary>
	''' True by default. When False, the column renderers drop the viewColumn.aspx link, the blank
	''' header cell and the delete cell. The index renderers ignore it.
	''' </summary>
	Protected bEnableEdit As Boolean = True
	''' <summary>
	''' Set only when a table name arrives in the query string, and stays empty otherwise.
	''' </summary>
	Protected sFormattedTable As String = ""
	''' <summary>
	''' Only ever incremented, by GetTableKeyColumns and by the counting pass in
	''' GetColumnsTableAccess. Both run before any column row is written, so every "prime" link
	''' value and the script block carry the same final count.
	''' </summary>
	Private iPrimaryKeyCount As Int32 = 0

	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Runs before the table and connection values are read, so the assignments below come
		' after whatever the base class restores.
		Call RestoreSession(False, True)

		' Trims spaces and then strips CR and LF anywhere in the value, so "Orders\r\n" becomes
		' "Orders". The result is used both in SQL (through PadQuotes) and in links.
		sTableName = Replace(Replace(Trim(Request.QueryString("table")), vbCr, ""), vbLf, "")
		' An empty name skips the connection setup and leaves sFormattedTable empty.
		' GetColumnsTable then exits early on the blank name, but GetIndexTable has no such check.
		If sTableName <> "" Then
			sConnectionId = Request.QueryString("connectionId")
			' SetConnection runs only after sConnectionId has been read from the query string, and
			' UpdateConnectionStringDb runs after it.
			Call SetConnection()
			Call UpdateConnectionStringDb()

			With New DbManager(Application)
				' The padding depends on sDbName, so the same table name can format differently
				' per engine.
				sFormattedTable = .PadColumnName(sTableName, sDbName, True)
			End With
		End If
	End Sub

	''' <summary>
	''' A prefix test sends any engine name starting with "SQL" to the SQL Server renderer. The
	''' other names must match exactly, and an unrecognised name writes nothing.
	''' </summary>
	Sub GetIndexTable()
		If Left(sDbName, 3) = "SQL" Then
			Call GetIndexTable_SQL()
		Else
			If sDbName = "MySql" Then
				Call GetIndexTable_MySql()
			Else
				If sDbName = "ORA" Then
					Call GetIndexTable_ORA()
				Else
					If sDbName = "DB2" Then
						Call GetIndexTable_DB2()
					Else
						If sDbName = "JET" Then
							Call GetIndexTable_JET()
						End If
					End If
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Uses two queries. The first loads every (index, column) pair into a DataTable, and the
	''' second streams each distinct index with its uniqueness flag. For each streamed index the
	''' matching pairs are pulled from the DataTable and joined into a comma list.
	''' </summary>
	Private Sub GetIndexTable_MySql()
		Dim r As New GenericDataReader(Application)
		Dim iCnt As Integer
		Dim dm As New DbManager(Application)
		Dim dt As DataTable
		Dim sSql As String
		Dim drS() As DataRow

		Dim sUnique As String
		Dim sIcon As String
		Dim sName As String
		Dim sIdx As String
		Dim sNonUnique As String
		Dim j As Integer
		Dim sColName As String

		sSql = "SELECT INDEX_NAME, COLUMN_NAME " & _
			" FROM information_schema.STATISTICS" & _
			" WHERE TABLE_NAME = '" & dm.PadQuotes(sTableName) & "'"
		' Without a database name the filter is on table name only, so same-named tables in other
		' schemas add their indexes too.
		If sDatabaseName <> "" Then sSql = sSql & " AND TABLE_SCHEMA = '" & dm.PadQuotes(sDatabaseName) & "'"
		dt = dm.GetTable(sSql, sConnectionString, iConnectionType)
		' With no index rows the method returns before writing anything, not even an empty table.
		If dt.Rows.Count = 0 Then Exit Sub


		sSql = "SELECT DISTINCT INDEX_NAME, NON_UNIQUE " & _
			" FROM information_schema.STATISTICS" & _
			" WHERE TABLE_NAME = '" & dm.PadQuotes(sTableName) & "'"
		If sDatabaseName <> "" Then sSql = sSql & " AND TABLE_SCHEMA = '" & dm.PadQuotes(sDatabaseName) & "'"
		r.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
		If not r.HasRows Then
			r.Close()
		Else
			Response.Write("<table border=0 cellspacing=1 id='tblIndexes'>" & vbCrLf)
			Response.Write("<tr>" & vbCrLf)
			Response.Write("<th>Index Name</th>" & vbCrLf)
			Response.Write("<th>&nbsp;</th>" & vbCrLf)
			Response.Write("</tr>" & vbCrLf)

			iCnt = 0
			Do While r.Read()
				sIdx = r.GetValue(r.GetOrdinal("INDEX_NAME"))
				' Appending "" makes the flag a string, so the test below compares text against
				' "0".
				sNonUnique = r.GetValue(r.GetOrdinal("NON_UNIQUE")) & ""
				sUnique = "Non Unique"

				iCnt = iCnt + 1
				sIcon = "Index.gif"
				' NON_UNIQUE "0" marks a unique index, which gets the IndexC icon and the "Unique"
				' title. Any other value keeps Index.gif and "Non Unique".
				If sNonUnique = "0" Then
					sIcon = "IndexC.gif"
					sUnique = "Unique"
				End If

				sName = ""
				' Filters the first query's pairs by index name. For example, rows (ix_a, c1) and
				' (ix_a, c2) give sName "c1,c2".
				drS = dt.Select("INDEX_NAME = '" & sIdx & "'")
				For j = 0 To drS.Length - 1
					sColName = drS(j)("COLUMN_NAME")

					If Not sName = "" Then sName = sName & ","
					sName = sName & sColName
				Next

				Response.Write("<tr>" & vbCrLf)
				' Numbering starts at 1. The same number goes into inx, hdnIndex, dtDeleteIndex
				' and the DeleteIndex argument, so the client handler can reach the row's cells
				' and its column list.
				Response.Write("<td nowrap nowrap id='inx" & iCnt & "'>")
				' Each query-string value is URL-encoded separately. The display text below is
				' HTML-encoded instead.
				Response.Write("<a href='viewIndex.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&table=" & Server.UrlEncode(sTableName) & "&db=" & Server.UrlEncode(sDatabaseName) & "&index=" & Server.UrlEncode(sIdx) & "'>")
				Response.Write("<img border=0 width=17 height=16 src='../images/" & sIcon & "' title=""" & sUnique & """>")
				Response.Write(Server.HtmlEncode(sIdx) & "</a>")
				Response.Write("<input type=hidden name=hdnIndex" & iCnt & " value=""" & Server.HtmlEncode(sName) & """></td>" & vbCrLf)
				Response.Write("<td id='dtDeleteIndex" & iCnt & "' align=center><img src='../images/del.gif' width=11 height=12 onclick='DeleteIndex(" & iCnt & ")' style='cursor:pointer'></td>")
				Response.Write("</tr>" & vbCrLf)
			Loop
			r.Close()

			Response.Write("</table>" & vbCrLf)
		End If

	End Sub

	''' <summary>
	''' Opens a late-bound ADO connection, attaches an ADOX catalog to it, and walks every catalog
	''' table to find the one whose name equals sTableName. The header is written before the search,
	''' so a table with no indexes, or no match, still yields a header-only table.
	''' </summary>
	Private Sub GetIndexTable_JET()
		Dim objCnn As Object
		Dim objCat As Object

		Dim objTable As Object
		Dim objIndex As Object
		Dim objColumn As Object

		Dim sIdxDesc As String
		Dim sTbl As String
		Dim sIdx As String
		Dim sIcon As String
		Dim sName As String

		objCnn = CreateObject("ADODB.Connection")
		objCat = CreateObject("ADOX.Catalog")
		Dim sClust As String = ""
		Dim iCnt As Integer = 0

		' The catalog works only after this connection is open and assigned as its
		' ActiveConnection.
		objCnn.Open(sConnectionString)
		objCat.ActiveConnection = objCnn

		Response.Write("<table border=0 cellspacing=1 id='tblIndexes'>" & vbCrLf)
		Response.Write("<tr>" & vbCrLf)
		Response.Write("<th>Index Name</th>" & vbCrLf)
		Response.Write("<th>&nbsp;</th>" & vbCrLf)
		Response.Write("</tr>" & vbCrLf)

		For Each objTable In objCat.Tables
			sTbl = objTable.Name
			If sTbl = sTableName Then

				For Each objIndex In objTable.Indexes
					' The counter starts at 0 and grows only inside the matching table, so rows
					' are numbered 1 to n.
					iCnt = iCnt + 1
					sIdx = objIndex.Name
					' Flags are appended in the order unique, primary key, clustered. A unique
					' clustered primary key gives "Unique Primary Key Clustered". A non-unique
					' primary key gives " Primary Key" with a leading space.
					sIdxDesc = IIf(objIndex.Unique, "Unique", "")
					sIcon = "Index.gif"

					If objIndex.PrimaryKey Then sIdxDesc = sIdxDesc & " Primary Key"

					' Only the clustered flag changes the icon; uniqueness affects only the title
					' text.
					If objIndex.Clustered Then
						sIcon = "IndexC.gif"
						sIdxDesc = sIdxDesc & " Clustered"
					End If

					sName = ""
					' Columns are joined in the order the index lists them, comma-separated with
					' no spaces.
					For Each objColumn In objIndex.Columns
						If Not sName = "" Then sName = sName & ","
						sName = sName + objColumn.Name
					Next

					Response.Write("<tr>" & vbCrLf)
					Response.Write("<td nowrap nowrap id='inx" & iCnt & "'>")
					Response.Write("<a href='viewIndex.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&table=" & Server.UrlEncode(sTableName) & "&db=" & Server.UrlEncode(sDatabaseName) & "&index=" & Server.UrlEncode(sIdx) & "'>")
					Response.Write("<img border=0 width=17 height=16 src='../images/" & sIcon & "' title=""" & sIdxDesc & """>")
					Response.Write(Server.HtmlEncode(sIdx) & "</a>")
					Response.Write("<input type=hidden name=hdnIndex" & iCnt & " value=""" & Server.HtmlEncode(sName) & """></td>" & vbCrLf)
					Response.Write("<td id='dtDeleteIndex" & iCnt & "' align=center><img src='../images/del.gif' width=11 height=12 onclick='DeleteIndex(" & iCnt & ")' style='cursor:pointer'></td>")
					Response.Write("</tr>" & vbCrLf)
				Next

			End If
		Next

		Response.Write("</table>" & vbCrLf)
	End Sub

	''' <summary>
	''' Reads every matching index in one query and shows each name as schema.name. A dotted table
	''' name is matched on TABSCHEMA.TABNAME. A bare name is matched on TABNAME alone, so same-named
	''' tables in several schemas all contribute rows.
	''' </summary>
	Private Sub GetIndexTable_DB2()
		Dim r As New GenericDataReader(Application)
		Dim i As Integer
		Dim dm As New DbManager(Application)
		Dim sSql As String

		Dim sIcon As String
		Dim sIdxType As String
		Dim sIdx As String
		Dim sColumns As String
		Dim sName As String


		sSql = "SELECT concat(concat(INDSCHEMA,'.'),INDNAME) AS INDNAME, INDEXTYPE, COLNAMES FROM SYSCAT.INDEXES"

		If sTableName.IndexOf(".") = -1 Then
			sSql = sSql & " WHERE TABNAME = '" & dm.PadQuotes(sTableName) & "'"
		Else
			sSql = sSql & " WHERE concat(concat(TABSCHEMA,'.'), TABNAME) = '" & dm.PadQuotes(sTableName) & "'"
		End If

		r.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
		' With no rows the reader is closed and no table markup is written.
		If not r.HasRows Then
			r.Close()
		Else
			Response.Write("<table border=0 cellspacing=1 id='tblIndexes'>" & vbCrLf)
			Response.Write("<tr>" & vbCrLf)
			Response.Write("<th>Index Name</th>" & vbCrLf)
			Response.Write("<th>&nbsp;</th>" & vbCrLf)
			Response.Write("</tr>" & vbCrLf)

			i = 0
			Do While r.Read()
				sIdx = r.GetValue(r.GetOrdinal("INDNAME"))
				sColumns = r.GetValue(r.GetOrdinal("COLNAMES"))
				sIdxType = r.GetValue(r.GetOrdinal("INDEXTYPE"))

				i = i + 1
				' A value such as "+COL1+COL2" becomes ",COL1,COL2" here, and the leading comma is
				' then dropped to give "COL1,COL2". Only "+" separators are converted.
				sColumns = Replace(sColumns, "+", ",")
				If Left(sColumns, 1) = "," Then
					sColumns = sColumns.Substring(1)
				End If

				sIcon = "Index.gif"
				' Only INDEXTYPE "CLUS" gets the IndexC icon. The raw type code becomes the image
				' title.
				If sIdxType = "CLUS" Then
					sIcon = "IndexC.gif"
				End If

				Response.Write("<tr>" & vbCrLf)
				Response.Write("<td nowrap nowrap id='inx" & i & "'>")
				Response.Write("<a href='viewIndex.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&table=" & Server.UrlEncode(sTableName) & "&db=" & Server.UrlEncode(sDatabaseName) & "&index=" & Server.UrlEncode(sIdx) & "'>")
				Response.Write("<img border=0 width=17 height=16 src='../images/" & sIcon & "' title=""" & Server.HtmlEncode(sIdxType) & """>")
				Response.Write(Server.HtmlEncode(sIdx) & "</a>")
				Response.Write("<input type=hidden name=hdnIndex" & i & " value=""" & Server.HtmlEncode(sColumns) & """></td>" & vbCrLf)
				Response.Write("<td id='dtDeleteIndex" & i & "' align=center><img src='../images/del.gif' width=11 height=12 onclick='DeleteIndex(" & i & ")' style='cursor:pointer'></td>")
				Response.Write("</tr>" & vbCrLf)
			Loop
			r.Close()

			Response.Write("</table>" & vbCrLf)
		End If

	End Sub

	''' <summary>
	''' Both queries match OWNER.TABLE_NAME against sTableName, so a bare name finds nothing and no
	''' markup is written. GetColumnsTableOra prefixes sTableName with the "db" query value and that
	''' change stays on the field, so running it first can turn a bare name into a match here.
	''' </summary>
	Private Sub GetIndexTable_ORA()
		Dim r As New GenericDataReader(Application)
		Dim i As Integer
		Dim dm As New DbManager(Application)
		Dim sSql As String
		Dim drS() As DataRow
		Dim dt As DataTable

		Dim sIcon As String
		Dim sUniqueness As String
		Dim sIdx As String
		Dim sColumns As String
		Dim sColName As String
		Dim j As Integer

		sSql = "select COLUMN_NAME, INDEX_NAME " & _
			" from ALL_IND_COLUMNS " & _
			" WHERE concat(concat(TABLE_OWNER,'.'), TABLE_NAME) = '" & dm.PadQuotes(sTableName) & "'"
		' Loads all (column, index) pairs up front. Each index row below filters this table
		' instead of issuing another query.
		dt = dm.GetTable(sSql, sConnectionString, iConnectionType)

		sSql = "select INDEX_NAME, UNIQUENESS" & _
			" from ALL_INDEXES " & _
			" WHERE concat(concat(TABLE_OWNER,'.'), TABLE_NAME) = '" & dm.PadQuotes(sTableName) & "'"
		r.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
		If not r.HasRows Then
			r.Close()
		Else
			Response.Write("<table border=0 cellspacing=1 id='tblIndexes'>" & vbCrLf)
			Response.Write("<tr>" & vbCrLf)
			Response.Write("<th>Index Name</th>" & vbCrLf)
			Response.Write("<th>&nbsp;</th>" & vbCrLf)
			Response.Write("</tr>" & vbCrLf)

			i = 0
			Do While r.Read()
				sIdx = r.GetValue(r.GetOrdinal("INDEX_NAME"))
				sUniqueness = r.GetValue(r.GetOrdinal("UNIQUENESS"))

				i = i + 1
				sIcon = "Index.gif"
				' UNIQUENESS "UNIQUE" selects IndexC.gif. The uniqueness text goes in the cell's
				' title rather than the image's.
				If sUniqueness = "UNIQUE" Then sIcon = "IndexC.gif"

				sColumns = ""
				' For example, pairs (PK_EMP, ID) and (PK_EMP, DEPT) give "ID,DEPT".
				drS = dt.Select("INDEX_NAME = '" & sIdx & "'")
				For j = 0 To drS.Length - 1
					sColName = drS(j)("COLUMN_NAME")

					If Not sColumns = "" Then sColumns = sColumns & ","
					sColumns = sColumns & sColName
				Next

				Response.Write("<tr>" & vbCrLf)
				Response.Write("<td nowrap nowrap id='inx" & i & "' title=""" & Server.HtmlEncode(sUniqueness) & """>")
				Response.Write("<a href='viewIndex.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&table=" & Server.UrlEncode(sTableName) & "&db=" & Server.UrlEncode(sDatabaseName) & "&index=" & Server.UrlEncode(sIdx) & "'>")
				Response.Write("<img border=0 width=17 height=16 src='../images/" & sIcon & "'>")
				Response.Write(Server.HtmlEncode(sIdx) & "</a>")
				Response.Write("<input type=hidden name=hdnIndex" & i & " value=""" & Server.HtmlEncode(sColumns) & """></td>" & vbCrLf)
				Response.Write("<td id='dtDeleteIndex" & i & "' align=center><img src='../images/del.gif' width=11 height=12 onclick='DeleteIndex(" & i & ")' style='cursor:pointer'></td>")
				Response.Write("</tr>" & vbCrLf)
			Loop
			r.Close()
			' The DataTable is disposed only on this branch; the no-rows branch closes just the
			' reader.
			dt.Dispose()

			Response.Write("</table>" & vbCrLf)
		End If
	End Sub

	''' <summary>
	''' Calls sp_helpindex and turns its description text into an icon choice and a constraint flag.
	''' That flag is passed as DeleteIndex's second argument, so the client can handle unique-key
	''' constraints separately from plain indexes.
	''' </summary>
	Private Sub GetIndexTable_SQL()
		Dim r As New GenericDataReader(Application)
		Dim i As Integer
		Dim dm As New DbManager(Application)
		Dim sSql As String

		Dim sIcon As String
		Dim sDesc As String
		Dim sIdx As String
		Dim sColumns As String
		Dim iConstraint As Integer

		' If GetColumnsTableSqlServer has already run in this request, sTableName may carry the
		' "dbo." prefix it adds.
		sSql = "EXEC sp_helpindex '" & dm.PadQuotes(sTableName) & "'"
		r.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
		If not r.HasRows Then
			r.Close()
		Else
			Response.Write("<table border=0 cellspacing=1 id='tblIndexes'>" & vbCrLf)
			Response.Write("<tr>" & vbCrLf)
			Response.Write("<th>Index Name</th>" & vbCrLf)
			Response.Write("<th>&nbsp;</th>" & vbCrLf)
			Response.Write("</tr>" & vbCrLf)

			i = 0
			Do While r.Read()
				sIdx = r.GetValue(r.GetOrdinal("index_name"))
				sColumns = r.GetValue(r.GetOrdinal("index_keys"))
				sDesc = r.GetValue(r.GetOrdinal("index_description"))
				iConstraint = 0

				i = i + 1
				sIcon = "Index.gif"
				' The prefix test separates "clustered, unique, primary key located on PRIMARY"
				' (IndexC icon) from "nonclustered, unique, unique key located on PRIMARY". The
				' second does not start with "clustered", and its "unique key" gives the
				' constraint icon and iConstraint 1.
				If Left(sDesc, 9) = "clustered" Then
					sIcon = "IndexC.gif"
				Else
					If sDesc.IndexOf("unique key") <> -1 Then
						sIcon = "UniqueConstraint.gif"
						iConstraint = 1
					End If
				End If

				Response.Write("<tr>" & vbCrLf)
				Response.Write("<td nowrap nowrap id='inx" & i & "'>")
				Response.Write("<a href='viewIndex.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&table=" & Server.UrlEncode(sTableName) & "&db=" & Server.UrlEncode(sDatabaseName) & "&index=" & Server.UrlEncode(sIdx) & "'>")
				Response.Write("<img border=0 width=17 height=16 src='../images/" & sIcon & "' title=""" & Server.HtmlEncode(sDesc) & """>")
				Response.Write(Server.HtmlEncode(sIdx) & "</a>")
				Response.Write("<input type=hidden name=hdnIndex" & i & " value=""" & Server.HtmlEncode(sColumns) & """></td>" & vbCrLf)
				Response.Write("<td id='dtDeleteIndex" & i & "' align=center><img src='../images/del.gif' width=11 height=12 onclick='DeleteIndex(" & i & "," & iConstraint & ")' style='cursor:pointer'></td>")
				Response.Write("</tr>" & vbCrLf)
			Loop
			r.Close()

			Response.Write("</table>" & vbCrLf)
		End If
	End Sub

	Sub GetColumnsTable()
		' Blank or all-space connection id or table name writes nothing.
		If Trim(sConnectionId) = "" Or Trim(sTableName) = "" Then Exit Sub

		Select Case True
			' Both SQL Server and MySql use the INFORMATION_SCHEMA renderer, which branches on
			' sDbName internally. Any other unmatched engine writes nothing.
			Case Left(sDbName, 3) = "SQL", sDbName = "MySql"
				Call GetColumnsTableSqlServer()
			Case sDbName = "ORA"
				Call GetColumnsTableOra()
			Case sDbName = "DB2"
				Call GetColumnsTableDb2()
			Case sDbName = "JET"
				Call GetColumnsTableAccess()
		End Select
	End Sub

	''' <summary>
	''' Streams SYSCAT.COLUMNS in column order and flags key and identity columns from
	''' GetTableKeyColumns. GetTableKeyColumns runs before the first row is written, so
	''' iPrimaryKeyCount is already final in every link.
	''' </summary>
	Private Sub GetColumnsTableDb2()
		If Trim(sConnectionId) = "" Or Trim(sTableName) = "" Then Exit Sub

		Response.Write("<table border=0 cellspacing=1>")
		Response.Write("<tr>")
		Response.Write("<th>Key</th>")
		Response.Write("<th>Column Name</th>")
		Response.Write("<th>Data Type</th>")
		Response.Write("<th>Size</th>")
		Response.Write("<th>Nulls</th>")
		Response.Write("<th>Default</th>")
		If bEnableEdit Then Response.Write("<th>&nbsp;</th>")
		Response.Write("</tr>" & vbCrLf)

		Dim bNulls As Boolean
		' The "db" query value is passed unchanged into each column link; it does not affect the
		' query.
		Dim sDb As String = Trim(Request.QueryString("db") & "")
		Dim sClass As String = ""

		With New GenericDataReader(Application)
			Dim dm As New DbManager(Application)
			Dim htKey As Hashtable = GetTableKeyColumns()
			Dim sColumn As String
			Dim sType As String
			Dim sSize As String
			Dim sDefault As String
			Dim sScale As String
			Dim sId As String
			Dim sSql As String
			Dim i As Int32

			sSql = "SELECT COLNAME, TYPENAME, LENGTH, SCALE, DEFAULT, NULLS, IDENTITY" & _
				" FROM SYSCAT.COLUMNS"

			If sTableName.IndexOf(".") = -1 Then
				' A bare name excludes the listed system schemas but still matches same-named
				' tables in every other schema. A dotted name is matched exactly on schema.table.
				sSql = sSql & " WHERE TABNAME = '" & dm.PadQuotes(sTableName) & "' AND NOT TABSCHEMA IN ('SYSCAT', 'SYSIBM', 'SYSIBMADM', 'SYSSTAT', 'SYSTOOLS','SYSFUN')"
			Else
				sSql = sSql & " WHERE concat(concat(TABSCHEMA,'.'), TABNAME) = '" & dm.PadQuotes(sTableName) & "'"
			End If

			sSql = sSql & " ORDER BY COLNO"
			.SetCommonDataReader(sSql, sConnectionString, iConnectionType)

			i = 0
			Do While .Read()
				sColumn = .GetValue(.GetOrdinal("COLNAME"))
				sType = .GetValue(.GetOrdinal("TYPENAME"))
				sId = .GetValue(.GetOrdinal("IDENTITY"))
				' NULLS "Y" means nullable, which shows the checked image.
				bNulls = (.GetValue(.GetOrdinal("NULLS")) = "Y")
				sSize = .GetValue(.GetOrdinal("LENGTH"))
				sDefault = .GetValue(.GetOrdinal("DEFAULT"))

				' DECIMAL folds precision and scale into the type, and the Size cell is left
				' blank. LENGTH 10 with SCALE 2 shows "DECIMAL (10, 2)".
				If sType = "DECIMAL" Then
					sScale = .GetValue(.GetOrdinal("SCALE"))
					sType = sType & " (" & sSize & ", " & sScale & ")"
					sSize = ""
				End If

				Response.Write("<tr " & sClass & ">")
				Response.Write("<td>")
				' Map values: 2 shows the auto-increment icon, 1 the key icon, and 0 leaves the
				' cell empty. Keys are the names as padded by PadColumnName with False, so a
				' column gets an icon only when COLNAME equals that form.
				If htKey.ContainsKey(sColumn) Then
					If htKey(sColumn) = 2 Then
						Response.Write("<img width=11 height=15 src='../images/ColumnAuto.gif' border=0 title='Auto Increment Column'>")
					ElseIf htKey(sColumn) = 1 Then
						Response.Write("<img width=11 height=15 src='../images/ColumnKey.gif' border=0 title='Key Column'>")
					End If
				End If
				Response.Write("</td>")
				' The dtName and dtDelete ids and the Delete argument share i, which starts at 0,
				' unlike the index rows, which start at 1.
				Response.Write("<td nowrap id='dtName" & i & "'>")
				If bEnableEdit Then
					Response.Write("<a href='viewColumn.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&table=" & Server.UrlEncode(sTableName) & "&db=" & Server.UrlEncode(sDb) & "&column=" & Server.UrlEncode(sColumn) & "&prime=" & iPrimaryKeyCount & "'>" & _
						"<img border=0 width=14 height=15 src='../images/Column.gif'> " & Server.HtmlEncode(sColumn) & "</a>")
				Else
					Response.Write(Server.HtmlEncode(sColumn))
				End If
				Response.Write("</td>")

				Response.Write("<td nowrap>" & Server.HtmlEncode(sType) & "</td>")
				Response.Write("<td nowrap>" & Server.HtmlEncode(sSize) & "</td>")
				Response.Write("<td nowrap align=center><img src='../images/" & IIf(bNulls, "checked.gif", "unchecked.gif") & "' width=13 height=13></td>")
				Response.Write("<td nowrap>" & Server.HtmlEncode(sDefault) & "</td>")
				If bEnableEdit Then Response.Write("<td id='dtDelete" & i & "' align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
				Response.Write("</tr>" & vbCrLf)

				' Alternates between no class and " class=Shade", so the first row is plain, the
				' second shaded, and so on.
				If sClass = "" Then sClass = " class=Shade" Else sClass = ""
				i = i + 1
			Loop
			.Close()

			Response.Write("</table>" & vbCrLf)
			Response.Write("<script>" & vbCrLf)
			' Writes the final key count into a script variable of the same name for client code.
			Response.Write("iPrimaryKeyCount = " & iPrimaryKeyCount & vbCrLf)
			Response.Write("</script>" & vbCrLf)
		End With
	End Sub

	''' <summary>
	''' Lists ALL_TAB_COLUMNS for OWNER.TABLE_NAME, formats numeric types, and marks keys from
	''' GetTableKeyColumnsOra.
	''' </summary>
	Private Sub GetColumnsTableOra()

		If Trim(sConnectionId) = "" Or Trim(sTableName) = "" Then Exit Sub

		Response.Write("<table border=0 cellspacing=1>")
		Response.Write("<tr>")
		Response.Write("<th>Key</th>")
		Response.Write("<th>Column Name</th>")
		Response.Write("<th>Data Type</th>")
		Response.Write("<th>Size</th>")
		Response.Write("<th>Nulls</th>")
		Response.Write("<th>Default</th>")
		If bEnableEdit Then Response.Write("<th>&nbsp;</th>")
		Response.Write("</tr>" & vbCrLf)

		Dim bNulls As Boolean
		Dim sDb As String = Trim(Request.QueryString("db") & "")

		' Prefixes a bare name with the "db" query value, for example db "HR" and "EMP" give
		' "HR.EMP". This rewrites the shared field, so the links and any later index lookup use
		' the prefixed form. With no dot and no db, the query below matches nothing.
		If sTableName.IndexOf(".") = -1 AndAlso sDb <> "" Then sTableName = sDb & "." & sTableName
		Dim sClass As String = ""
		Dim htKey As Hashtable = GetTableKeyColumnsOra()


		With New GenericDataReader(Application)
			Dim dm As New DbManager(Application)
			Dim sColumn As String
			Dim sType As String
			Dim sSize As String
			Dim sDefault As String
			Dim sPrec As String
			Dim sScale As String
			Dim sSql As String
			Dim i As Int32

			sSql = "select * from ALL_TAB_COLUMNS" & _
				" where CONCAT(CONCAT(OWNER,'.'), TABLE_NAME) = '" & dm.PadQuotes(sTableName) & "'"
			.SetCommonDataReader(sSql, sConnectionString, iConnectionType)

			i = 0
			Do While .Read()
				sColumn = .GetValue(.GetOrdinal("COLUMN_NAME"))
				sType = .GetValue(.GetOrdinal("DATA_TYPE"))
				' NULLABLE "Y" means nullable.
				bNulls = (.GetValue(.GetOrdinal("NULLABLE")) = "Y")
				sSize = .GetValue(.GetOrdinal("DATA_LENGTH"))
				sDefault = .GetValue(.GetOrdinal("DATA_DEFAULT"))

				' Only these exact lowercase spellings are reformatted. A match folds
				' DATA_PRECISION and DATA_SCALE into the type while keeping DATA_LENGTH in the
				' Size cell.
				If sType = "decimal" OrElse sType = "numeric" Then
					sPrec = .GetValue(.GetOrdinal("DATA_PRECISION"))
					sScale = .GetValue(.GetOrdinal("DATA_SCALE"))
					sType = sType & " (" & sPrec & ", " & sScale & ")"
				ElseIf sType = "text" OrElse sType = "image" Then
					sSize = ""
				End If

				Response.Write("<tr " & sClass & ">")
				Response.Write("<td>")
				If htKey.ContainsKey(sColumn) Then
					If htKey(sColumn) = 2 Then
						Response.Write("<img width=11 height=15 src='../images/ColumnAuto.gif' border=0 title='Auto Increment Column'>")
					ElseIf htKey(sColumn) = 1 Then
						Response.Write("<img width=11 height=15 src='../images/ColumnKey.gif' border=0 title='Key Column'>")
					End If
				End If
				Response.Write("</td>")
				Response.Write("<td nowrap id='dtName" & i & "'>")
				If bEnableEdit Then
					Response.Write("<a href='viewColumn.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&table=" & Server.UrlEncode(sTableName) & "&db=" & Server.UrlEncode(sDb) & "&column=" & Server.UrlEncode(sColumn) & "&prime=" & iPrimaryKeyCount & "'>" & _
						"<img border=0 width=14 height=15 src='../images/Column.gif'> " & Server.HtmlEncode(sColumn) & "</a>")
				Else
					Response.Write(Server.HtmlEncode(sColumn))
				End If
				Response.Write("</td>")

				Response.Write("<td nowrap>" & Server.HtmlEncode(sType) & "</td>")
				Response.Write("<td nowrap>" & Server.HtmlEncode(sSize) & "</td>")
				Response.Write("<td nowrap align=center><img src='../images/" & IIf(bNulls, "checked.gif", "unchecked.gif") & "' width=13 height=13></td>")
				Response.Write("<td nowrap>" & Server.HtmlEncode(sDefault) & "</td>")
				If bEnableEdit Then Response.Write("<td id='dtDelete" & i & "' align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
				Response.Write("</tr>" & vbCrLf)

				If sClass = "" Then sClass = " class=Shade" Else sClass = ""
				i = i + 1
			Loop
			.Close()

			Response.Write("</table>" & vbCrLf)
			Response.Write("<script>" & vbCrLf)
			Response.Write("iPrimaryKeyCount = " & iPrimaryKeyCount & vbCrLf)
			Response.Write("</script>" & vbCrLf)
		End With
	End Sub

	''' <summary>
	''' Builds the column list from schema rows of an empty result set instead of catalog views. It
	''' has no Default column, and its links carry no db parameter.
	''' </summary>
	Private Sub GetColumnsTableAccess()
		If Trim(sConnectionId) = "" Or Trim(sTableName) = "" Then Exit Sub

		Response.Write("<table border=0 cellspacing=1>")
		Response.Write("<tr>")
		Response.Write("<th>Key</th>")
		Response.Write("<th>Column Name</th>")
		Response.Write("<th>Data Type</th>")
		Response.Write("<th>Size</th>")
		Response.Write("<th>Nulls</th>")
		If bEnableEdit Then Response.Write("<th>&nbsp;</th>")
		Response.Write("</tr>" & vbCrLf)

		Dim sClass As String = ""

		With New DbManager(Application)
			' "where 0=1" returns no data rows. With bKeyInfo set, the schema rows still describe
			' every column.
			Dim sSql As String = "select * from " & .PadColumnName(sTableName, sDbName, True) & " where 0=1"
			Dim oRows As DataRowCollection
			Dim b As Boolean
			Dim i As Int32


			.bKeyInfo = True
			oRows = .GetDataRowCollection(sSql, sConnectionString, iConnectionType)

			' A first pass counts key columns so that every link in the second pass carries the
			' full count, not a running one.
			For i = 0 To oRows.Count - 1
				b = oRows(i)("IsKey")
				If b Then iPrimaryKeyCount = iPrimaryKeyCount + 1
			Next

			For i = 0 To oRows.Count - 1
				Dim sColumn As String = oRows(i)("ColumnName")
				Dim sSize As String = oRows(i)("ColumnSize")
				' The CLR type's full name is mapped to an engine-style label; the column size
				' only matters for the Currency case.
				Dim sType As String = PadAccessDataType(oRows(i)("DATATYPE").FullName, sSize)
				Dim bNulls As Boolean = oRows(i)("AllowDBNull")
				Dim bKey As Boolean = oRows(i)("IsKey")
				Dim bAutoInc As Boolean = oRows(i)("IsAutoIncrement")

				Response.Write("<tr " & sClass & ">")
				Response.Write("<td>")

				' Auto-increment takes precedence, so an auto-increment key column shows only the
				' auto icon.
				If bAutoInc Then
					Response.Write("<img width=11 height=15 src='../images/ColumnAuto.gif' border=0 title='Auto Increment Column'>")
				ElseIf bKey Then
					Response.Write("<img width=11 height=15 src='../images/ColumnKey.gif' border=0 title='Key Column'>")
				End If
				Response.Write("</td>")
				Response.Write("<td nowrap id='dtName" & i & "'>")

				If bEnableEdit Then
					Response.Write("<a href='viewColumn.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&table=" & Server.UrlEncode(sTableName) & "&column=" & _
						Server.UrlEncode(sColumn) & "&prime=" & iPrimaryKeyCount & "'>" & _
						"<img border=0 width=14 height=15 src='../images/Column.gif'> " & Server.HtmlEncode(sColumn) & "</a>")
				Else
					Response.Write(Server.HtmlEncode(sColumn))
				End If
				Response.Write("</td>")
				Response.Write("<td nowrap>" & Server.HtmlEncode(sType) & "</td>")
				Response.Write("<td nowrap>" & Server.HtmlEncode(sSize) & "</td>")
				Response.Write("<td nowrap align=center><img src='../images/" & IIf(bNulls, "checked.gif", "unchecked.gif") & "' width=13 height=13></td>")
				If bEnableEdit Then Response.Write("<td id='dtDelete" & i & "' align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
				Response.Write("</tr>" & vbCrLf)

				If sClass = "" Then sClass = " class=Shade" Else sClass = ""
			Next

			Response.Write("</table>" & vbCrLf)
			Response.Write("<script>" & vbCrLf)
			Response.Write("iPrimaryKeyCount = " & iPrimaryKeyCount & vbCrLf)
			Response.Write("</script>" & vbCrLf)
		End With
	End Sub

	''' <summary>
	''' Strips "System." from a CLR type name and maps a few types to engine-style labels.
	''' System.Decimal with size "8" gives "Currency", and System.Int32 gives "Integer". Unmapped
	''' names pass through, so System.String gives "String" and a Decimal of another size gives
	''' "Decimal".
	''' </summary>
	Private Function PadAccessDataType(ByVal sDataType As String, ByVal sColumnSize As String) As String
		sDataType = Replace(sDataType, "System.", "")
		If sDataType = "Decimal" AndAlso sColumnSize = "8" Then Return "Currency"
		If sDataType = "Int16" Then Return "Short"
		If sDataType = "Int32" Then Return "Integer"
		If sDataType = "Int64" Then Return "Long"
		If sDataType = "DateTime" Then Return "Date"
		Return sDataType
	End Function

	''' <summary>
	''' Reads INFORMATION_SCHEMA.COLUMNS for both SQL Server and MySql, formats numeric types, and
	''' marks keys from GetTableKeyColumns.
	''' </summary>
	Private Sub GetColumnsTableSqlServer()
		If Trim(sConnectionId) = "" Or Trim(sTableName) = "" Then Exit Sub

		Response.Write("<table border=0 cellspacing=1>")
		Response.Write("<tr>")
		Response.Write("<th>Key</th>")
		Response.Write("<th>Column Name</th>")
		Response.Write("<th>Data Type</th>")
		Response.Write("<th>Size</th>")
		Response.Write("<th>Nulls</th>")
		Response.Write("<th>Default</th>")
		If bEnableEdit Then Response.Write("<th>&nbsp;</th>")
		Response.Write("</tr>" & vbCrLf)

		Dim bNulls As Boolean
		' For SQL engines, "Orders" becomes "dbo.Orders" on the shared field. The key lookup, the
		' links and any later GetIndexTable_SQL call all see the prefixed name.
		If Left(sDbName, 3) = "SQL" AndAlso sTableName.IndexOf(".") = -1 Then sTableName = "dbo." & sTableName
		Dim sDb As String = Trim(Request.QueryString("db") & "")
		Dim sClass As String = ""
		' Called after the prefix is added, so the empty schema query in GetTableKeyColumns is
		' built from the dotted name.
		Dim htKey As Hashtable = GetTableKeyColumns()

		With New GenericDataReader(Application)
			Dim dm As New DbManager(Application)
			Dim sColumn As String
			Dim sType As String
			Dim sSize As String
			Dim sDefault As String
			Dim sPrec As String
			Dim sScale As String
			Dim sSql As String
			Dim i As Int32

			sSql = "select * from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME = '" & dm.PadQuotes(sTableName) & "'"
			' SQL Server is matched on schema plus name, which depends on the "dbo." prefix
			' added above when no schema was given. MySql is matched on the page's database.
			If sDbName = "MySql" AndAlso sDatabaseName <> "" Then sSql = sSql & " AND TABLE_SCHEMA = '" & dm.PadQuotes(sDatabaseName) & "'"
			' Overwrites the MySql-shaped query built above rather than extending it.
			If Left(sDbName, 3) = "SQL" Then sSql = "select * from INFORMATION_SCHEMA.COLUMNS where TABLE_SCHEMA + '.' + TABLE_NAME = '" & dm.PadQuotes(sTableName) & "'"
			.SetCommonDataReader(sSql, sConnectionString, iConnectionType)

			i = 0
			Do While .Read()
				sColumn = .GetValue(.GetOrdinal("COLUMN_NAME"))
				sType = .GetValue(.GetOrdinal("DATA_TYPE"))
				' IS_NULLABLE must be exactly "YES" for the checked image.
				bNulls = (.GetValue(.GetOrdinal("IS_NULLABLE")) = "YES")
				sSize = .GetValue(.GetOrdinal("CHARACTER_MAXIMUM_LENGTH"))
				sDefault = .GetValue(.GetOrdinal("COLUMN_DEFAULT"))

				' Numeric types show precision and scale in the type, for example "decimal (18,
				' 2)". text and image blank their Size cell.
				If sType = "decimal" OrElse sType = "numeric" Then
					sPrec = .GetValue(.GetOrdinal("NUMERIC_PRECISION"))
					sScale = .GetValue(.GetOrdinal("NUMERIC_SCALE"))
					sType = sType & " (" & sPrec & ", " & sScale & ")"
				ElseIf sType = "text" OrElse sType = "image" Then
					sSize = ""
				End If

				Response.Write("<tr " & sClass & ">")
				Response.Write("<td>")
				If htKey.ContainsKey(sColumn) Then
					If htKey(sColumn) = 2 Then
						Response.Write("<img width=11 height=15 src='../images/ColumnAuto.gif' border=0 title='Auto Increment Column'>")
					ElseIf htKey(sColumn) = 1 Then
						Response.Write("<img width=11 height=15 src='../images/ColumnKey.gif' border=0 title='Key Column'>")
					End If
				End If
				Response.Write("</td>")
				Response.Write("<td nowrap id='dtName" & i & "'>")
				If bEnableEdit Then
					Response.Write("<a href='viewColumn.aspx?connectionId=" & Server.UrlEncode(sConnectionId) & "&table=" & Server.UrlEncode(sTableName) & "&db=" & Server.UrlEncode(sDb) & "&column=" & Server.UrlEncode(sColumn) & "&prime=" & iPrimaryKeyCount & "'>" & _
						"<img border=0 width=14 height=15 src='../images/Column.gif'> " & Server.HtmlEncode(sColumn) & "</a>")
				Else
					Response.Write(Server.HtmlEncode(sColumn))
				End If
				Response.Write("</td>")

				Response.Write("<td nowrap>" & Server.HtmlEncode(sType) & "</td>")
				Response.Write("<td nowrap>" & Server.HtmlEncode(sSize) & "</td>")
				Response.Write("<td nowrap align=center><img src='../images/" & IIf(bNulls, "checked.gif", "unchecked.gif") & "' width=13 height=13></td>")
				Response.Write("<td nowrap>" & Server.HtmlEncode(sDefault) & "</td>")
				If bEnableEdit Then Response.Write("<td id='dtDelete" & i & "' align=center><img src='../images/del.gif' width=11 height=12 onclick='Delete(" & i & ")' style='cursor:pointer'></td>")
				Response.Write("</tr>" & vbCrLf)

				If sClass = "" Then sClass = " class=Shade" Else sClass = ""
				i = i + 1
			Loop
			.Close()

			Response.Write("</table>" & vbCrLf)
			Response.Write("<script>" & vbCrLf)
			Response.Write("iPrimaryKeyCount = " & iPrimaryKeyCount & vbCrLf)
			Response.Write("</script>" & vbCrLf)
		End With
	End Sub

	''' <summary>
	''' Builds a map from padded column name to 2 (auto-increment), 1 (key) or 0 (other), using
	''' schema rows from an empty result set. If a name repeats, the first entry wins. Every key row
	''' adds to iPrimaryKeyCount, including repeats, so each call raises the shared count again.
	''' </summary>
	Private Function GetTableKeyColumns() As Hashtable
		With New DbManager(Application)
			' The table name is padded in its True form here, while column names below use the
			' False form. Callers look up raw catalog names against these padded keys.
			Dim sSql As String = "select * from " & .PadColumnName(sTableName, sDbName, True) & " where 0=1"
			Dim oRows As DataRowCollection

			Dim bAutoInc, bPrimaryKey As Boolean
			Dim sColumn As String
			Dim ht As New Hashtable
			Dim i As Int32

			.bKeyInfo = True
			oRows = .GetDataRowCollection(sSql, sConnectionString, iConnectionType)

			For i = 0 To oRows.Count - 1
				bPrimaryKey = oRows(i)("IsKey")
				bAutoInc = oRows(i)("IsAutoIncrement")
				sColumn = .PadColumnName(oRows(i)("ColumnName"), sDbName, False)

				If bPrimaryKey Then iPrimaryKeyCount = iPrimaryKeyCount + 1

				' ContainsKey guards against duplicates because Hashtable.Add throws on a key that
				' is already present.
				If Not ht.ContainsKey(sColumn) Then
					If bAutoInc Then
						ht.Add(sColumn, 2)
					ElseIf bPrimaryKey Then
						ht.Add(sColumn, 1)
					Else
						ht.Add(sColumn, 0)
					End If
				End If
			Next

			Return ht
		End With
	End Function
End Class
