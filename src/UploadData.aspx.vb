Imports Microsoft.VisualBasic

Imports System.IO
Imports System.Xml
Imports System.Web.HttpApplication
Imports System.Configuration.ConfigurationSettings
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Security

''' <summary>
''' Handles an uploaded file for the table named in the query string. Page_Load picks a path by file
''' extension. The XML, Excel and CSV readers ask a header method for the column list and for
''' per-column type and nullability tables, then issue one INSERT per row and collect failures in
''' sError.
''' </summary>
Public Class UploadData
	Inherits DbAdminBase

	Protected WithEvents form1 As System.Web.UI.HTMLControls.HtmlForm
	Protected WithEvents File1 As System.Web.UI.HTMLControls.HtmlInputFile
	''' <summary>
	''' Table name used in every SQL statement here. Page_Load sets it before any import method
	''' runs.
	''' </summary>
	Protected sFormattedTable As String
	''' <summary>
	''' Accumulates error text. Failed inserts are joined with line breaks, and each is followed by
	''' the SQL that failed.
	''' </summary>
	Protected sError As String = ""
	''' <summary>
	''' Set only by InsertBCP, to the temp path where the upload was saved.
	''' </summary>
	Protected sBCPFilePath As String = ""

	''' <summary>
	''' Replaced by the posted selFieldTerm on each load. GetCsvDelimiter reads it.
	''' </summary>
	Private sFieldTerm As String = ","


	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

		RestoreSession(False, True)

		sDatabaseName = Request.QueryString("db")
		sConnectionId = Request.QueryString("connectionId")
		sTableName = Request.QueryString("table")
		sFieldTerm = Request.Form("selFieldTerm")

		SetConnection()
		UpdateConnectionStringDb()

		Dim oDb As DbManager
		oDb = New DbManager(Application)
		sFormattedTable = oDb.PadColumnName(Me.sTableName, sDbName, False)

		' For "ORA", a table name without a dot is qualified with the database name. For example,
		' table ORDERS in database SALES becomes SALES followed by a dot and the padded name. A
		' name that already has a dot keeps only its padding.
		If sDbName = "ORA" AndAlso sTableName.IndexOf(".") = -1 Then
			sFormattedTable = sDatabaseName & "." & sFormattedTable
		End If

		' Only a POST carrying a file triggers an import. Other requests just set the fields
		' above.
		If Request.ServerVariables("REQUEST_METHOD") = "POST" Then
			If Not IsNothing(File1.PostedFile) Then
				Try
					Dim sFileExtension As String
					' The choice rests on the last three characters of the client file name,
					' lowercased. "Book1.XLS" goes to the Excel path, while ".csv", ".txt" or any
					' other ending goes to the text path.
					sFileExtension = LCase(Right(File1.PostedFile.FileName, 3))

					Select Case sFileExtension
						Case "xml"
							Me.InsertXmlFile()
						Case "xls"
							Me.InsertExcelFile()
						Case Else
							' With chkBulkInsert ticked, the text file is only saved. Otherwise it
							' is parsed row by row.
							If Request.Form("chkBulkInsert") <> "" Then
								Me.InsertBCP()
							Else
								Me.InsertCSV()
							End If
					End Select
				Catch oEx As Exception
					Me.sError = oEx.Message
				End Try
			End If
		End If

	End Sub

	''' <summary>
	''' Saves the workbook to a temp file because the Jet provider opens a path, not a stream. With
	''' chkTop, the sheet's header names choose the target columns. Otherwise sheet columns must
	''' line up with table columns by position.
	''' </summary>
	Private Sub InsertExcelFile()

		' Truncation runs before the file is read, so with chkTruncate set an empty workbook still
		' leaves the table emptied.
		Me.TruncateTable()

		Dim oTempFile As TempFile
		oTempFile = New TempFile()
		oTempFile.DeleteOldFiles()
		Dim sTempFilePath As String
		sTempFilePath = oTempFile.GetTempFileName("xls")

		File1.PostedFile.SaveAs(sTempFilePath)

		Dim oDt As DataTable = GetDataTableFromExcel(sTempFilePath)

		If oDt Is Nothing Then
			Me.sError = "File contains no data."
			Exit Sub
		End If

		Dim oDataType As Hashtable
		Dim oAllowNulls As Hashtable
		oDataType = New Hashtable()
		oAllowNulls = New Hashtable()

		Dim sSql As String
		sSql = ""

		' Header mode keys the type tables by column name and lists only matched columns, in sheet
		' order. The other mode keys them by ordinal for every table column.
		If Request.Form("chkTop") <> "" Then
			Dim oColumnNames As ArrayList = New ArrayList()
			Dim k As Integer
			For k = 0 To oDt.Columns.Count - 1
				oColumnNames.Add(oDt.Columns(k).ColumnName)
			Next
			sSql = Me.GetSqlHeader(oColumnNames, oDataType, oAllowNulls)
		Else
			sSql = Me.GetSqlHeader(oDataType, oAllowNulls)
		End If

		Dim oDb As DbManager
		oDb = New DbManager(Application)

		Dim sInsertSql As String
		sInsertSql = ""

		Dim iTotalErrors As Long = 0
		Dim iMaxErrors As Long = 10
		' The default cap is 10 failed inserts. A posted value replaces it, and CLng throws on
		' non-numeric text.
		If Request.Form("selMaxErrors") <> "" Then
			iMaxErrors = CLng(Request.Form("selMaxErrors"))
		End If

		Dim i As Integer
		For i = 0 To oDt.Rows.Count - 1

			Dim sInsertValues As String
			sInsertValues = ""

			' Sheet columns whose name matched no table column are skipped, which keeps the value
			' list aligned with the column list from GetSqlHeader.
			If Request.Form("chkTop") <> "" Then
				Dim j As Integer
				For j = 0 To oDt.Columns.Count - 1

					Dim sColName As String
					sColName = oDt.Columns(j).ColumnName

					If oDataType.ContainsKey(sColName) Then

						Dim sThisValue As String
						sThisValue = Trim(oDt.Rows(i).Item(j) & "")
						Dim sThisDataType As String
						sThisDataType = CStr(oDataType.Item(sColName))
						Dim bThisAllowNull As Boolean
						bThisAllowNull = CBool(oAllowNulls.Item(sColName))

						If sInsertValues <> "" Then
							sInsertValues &= ", "
						End If

						' Empty cells become NULL, except a column with type code "S" that forbids
						' nulls. There the empty text goes through PadSqlValue instead. So an
						' empty cell in a non-null "S" column is padded, while in a nullable one
						' it is NULL.
						If sThisValue = "" AndAlso (sThisDataType <> "S" Or (sThisDataType = "S" And bThisAllowNull)) Then
							sInsertValues &= "NULL"
						Else
							sInsertValues &= oDb.PadSqlValue(sThisValue, sThisDataType, Me.sDbName)
						End If
					End If

				Next
			Else
				' Without a header, cell j is typed by table column j.
				Dim j As Integer
				For j = 0 To oDt.Columns.Count - 1

					Dim sThisValue As String
					sThisValue = Trim(oDt.Rows(i).Item(j) & "")
					Dim sThisDataType As String
					sThisDataType = CStr(oDataType.Item(j))
					Dim bThisAllowNull As Boolean
					bThisAllowNull = CBool(oAllowNulls.Item(j))

					If sInsertValues <> "" Then
						sInsertValues &= ", "
					End If

					If sThisValue = "" AndAlso (sThisDataType <> "S" Or (sThisDataType = "S" And bThisAllowNull)) Then
						sInsertValues &= "NULL"
					Else
						sInsertValues &= oDb.PadSqlValue(sThisValue, sThisDataType, Me.sDbName)
					End If

				Next
			End If

			sInsertSql = "INSERT INTO " & Me.sFormattedTable & " (" & sSql & ") " & " VALUES (" & sInsertValues & ")"
			Dim sResult As String
			sResult = oDb.ExecuteCommand(sInsertSql, Me.iConnectionType, Me.sConnectionString)
			' A non-empty result from ExecuteCommand counts as a failure. Once failures reach
			' iMaxErrors the method returns, so later rows are not inserted. For example, with
			' selMaxErrors 3 the third failure ends the import.
			If Not sResult = "" Then
				If Not Me.sError = "" Then Me.sError &= vbNewLine
				Me.sError &= sResult & ", SQL: " & sInsertSql

				iTotalErrors += 1
				If iTotalErrors >= iMaxErrors Then Exit Sub
			End If

		Next

	End Sub

	''' <summary>
	''' Opens the saved workbook through Jet OLE DB, with HDR following chkTop, so the first row
	''' becomes column names or data. Returns the first table whose name contains "$" and that has
	''' at least one row and one column, or Nothing when none does.
	''' </summary>
	Private Function GetDataTableFromExcel(ByVal sFilePath As String) As DataTable

		Dim sConnectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & sFilePath & ";Extended Properties=""Excel 8.0;HDR=" & IIf(Request.Form("chkTop") <> "", "Yes", "No") & ";"""

		Dim oConn As OleDb.OleDbConnection = New OleDb.OleDbConnection(sConnectionString)
		oConn.Open()
		Dim dt As DataTable = oConn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, Nothing)

		Dim i As Integer
		For i = 0 To dt.Rows.Count - 1
			Dim sTableName As String = dt.Rows(i)("TABLE_NAME").ToString

			If sTableName.IndexOf("$") <> -1 Then
				Dim ds As New DataSet()
				' Fill opens the connection again if an earlier pass closed it, so later tables
				' can still be read after the Close below.
				Dim da As New OleDb.OleDbDataAdapter("SELECT * FROM [" & sTableName & "]", oConn)
				da.TableMappings.Add("Table", sTableName)
				da.Fill(ds)
				Dim dtSheet As DataTable = ds.Tables(0)
				' Closed before the size check, so a returned sheet leaves no open connection.
				oConn.Close()

				If dtSheet.Rows.Count > 0 And dtSheet.Columns.Count > 0 Then Return dtSheet

			End If
		Next

		oConn.Close()
		Return Nothing

	End Function

	''' <summary>
	''' Expects a root data element holding row elements. The first row's child element names decide
	''' the column list, and every row supplies values by element name.
	''' </summary>
	Private Sub InsertXmlFile()

		Me.TruncateTable()

		Dim oXml As XmlDocument
		oXml = New XmlDocument()
		' With no resolver, external DTDs and entities are not fetched while loading.
		oXml.XmlResolver = Nothing
		oXml.Load(File1.PostedFile.InputStream)

		Dim oNodes As XmlNodeList
		oNodes = oXml.SelectNodes("data/row")

		If oNodes.Count = 0 Then
			Me.sError = "File contains no data."
			Exit Sub
		End If

		Dim oColumns As ArrayList
		oColumns = New ArrayList()
		Dim j As Integer
		' Only the first row shapes the column list. Values are appended in each row's own element
		' order, so later rows must give matched elements in that same order.
		For j = 0 To oNodes.Item(0).ChildNodes.Count - 1
			Dim oFirstRowNode As XmlNode
			oFirstRowNode = oNodes.Item(0).ChildNodes.Item(j)
			Dim sColumn As String
			sColumn = oFirstRowNode.Name
			oColumns.Add(sColumn)
		Next

		Dim oDataType As Hashtable
		Dim oAllowNulls As Hashtable
		oDataType = New Hashtable()
		oAllowNulls = New Hashtable()

		Dim sSql As String
		' A name repeated among the first row's elements makes Hashtable.Add throw, and Page_Load
		' reports that message.
		sSql = Me.GetSqlHeader(oColumns, oDataType, oAllowNulls)

		Dim oDb As DbManager
		oDb = New DbManager(Application)

		Dim sInsertSql As String
		sInsertSql = ""

		Dim iTotalErrors As Long = 0
		Dim iMaxErrors As Long = 10
		If Request.Form("selMaxErrors") <> "" Then
			iMaxErrors = CLng(Request.Form("selMaxErrors"))
		End If

		Dim oNode As XmlNode
		For Each oNode In oNodes

			Dim sInsertValues As String
			sInsertValues = ""

			Dim k As Integer
			For k = 0 To oNode.ChildNodes.Count - 1

				Dim oChildNode As XmlNode
				oChildNode = oNode.ChildNodes.Item(k)
				Dim sThisField As String
				sThisField = oChildNode.Name
				' An element that names no column of the table gets no value.
				If Not oDataType.ContainsKey(sThisField) Then Continue For
				Dim sThisValue As String
				sThisValue = Trim(oChildNode.InnerText & "")
				Dim sThisDataType As String
				sThisDataType = CStr(oDataType.Item(sThisField))
				Dim bThisAllowNull As Boolean
				bThisAllowNull = CBool(oAllowNulls.Item(sThisField))

				If sInsertValues <> "" Then
					sInsertValues &= ", "
				End If

				' Same null rule as in InsertExcelFile.
				If sThisValue = "" AndAlso (sThisDataType <> "S" Or (sThisDataType = "S" And bThisAllowNull)) Then
					sInsertValues &= "NULL"
				Else
					sInsertValues &= oDb.PadSqlValue(sThisValue, sThisDataType, Me.sDbName)
				End If

			Next

			sInsertSql = "INSERT INTO " & Me.sFormattedTable & " (" & sSql & ") " & " VALUES (" & sInsertValues & ")"
			Dim sResult As String
			sResult = oDb.ExecuteCommand(sInsertSql, Me.iConnectionType, Me.sConnectionString)
			' Same failure cap as in InsertExcelFile.
			If Not sResult = "" Then
				If Not Me.sError = "" Then Me.sError &= vbNewLine
				Me.sError &= sResult & ", SQL: " & sInsertSql

				iTotalErrors += 1
				If iTotalErrors >= iMaxErrors Then Exit Sub
			End If

		Next

	End Sub

	''' <summary>
	''' Saves the upload to a fresh temp CSV path kept in sBCPFilePath. Unlike the other paths, it
	''' neither truncates the table nor reads or inserts rows.
	''' </summary>
	Private Sub InsertBCP()

		Dim oTempFile As TempFile
		oTempFile = New TempFile()
		oTempFile.DeleteOldFiles()
		Me.sBCPFilePath = oTempFile.GetTempFileName("csv")

		File1.PostedFile.SaveAs(Me.sBCPFilePath)

	End Sub

	Private Sub TruncateTable()

		' Runs only when chkTruncate is ticked. A failed statement is appended to sError and the
		' import still goes on.
		If Request.Form("chkTruncate") = "" Then Exit Sub

		Dim oDb As DbManager
		oDb = New DbManager(Application)

		Dim sSql As String
		sSql = ""
		' "JET" gets a DELETE. Every other sDbName gets TRUNCATE TABLE.
		If Me.sDbName = "JET" Then
			sSql = "delete from " & Me.sFormattedTable
		Else
			sSql = "truncate table " & Me.sFormattedTable
		End If
		Dim sResult As String
		sResult = oDb.ExecuteCommand(sSql, Me.iConnectionType, Me.sConnectionString)
		If Not sResult = "" Then
			Me.sError &= sResult & ", SQL: " & sSql
		End If

	End Sub

	''' <summary>
	''' Reads the upload line by line without saving it. With chkTop, the first line names the
	''' target columns; otherwise fields map to table columns by position. Lines containing double
	''' quotes take the quote-aware path, which rejoins fields split at delimiters inside quotes and
	''' can carry a quoted value over several lines.
	''' </summary>
	Private Sub InsertCSV()

		Dim bIgnoreFirstRow As Boolean
		bIgnoreFirstRow = (Request.Form("chkTop") <> "")

		Me.TruncateTable()

		Dim oDb As DbManager
		oDb = New DbManager(Application)

		Dim sInsertSql As String
		sInsertSql = ""

		Dim iTotalLines As Long = 0
		Dim iTotalErrors As Long = 0
		Dim iMaxErrors As Long = 10
		If Request.Form("selMaxErrors") <> "" Then
			iMaxErrors = CLng(Request.Form("selMaxErrors"))
		End If

		' bIgnoreDoubleQuote is True while a quoted value is still open from an earlier line.
		' aLines then holds that row's fields, and the row is inserted only once the closing quote
		' arrives.
		Dim bIgnoreDoubleQuote As Boolean = False
		Dim aLines As ArrayList = Nothing

		Dim postedFile As HttpPostedFile = File1.PostedFile
		Dim oStreamReader As StreamReader = New StreamReader(postedFile.InputStream)

		Dim sLine As String
		sLine = oStreamReader.ReadLine()

		Dim oDataType As Hashtable
		Dim oAllowNulls As Hashtable
		oDataType = New Hashtable()
		oAllowNulls = New Hashtable()

		Dim sSql As String
		sSql = ""

		Dim bExcludeColumns As Boolean = False

		' An empty file skips the header lookup by name and falls back to table order. The loop
		' below then does nothing.
		If bIgnoreFirstRow AndAlso Not sLine Is Nothing Then
			sSql = Me.GetCustomSqlHeader(sLine, oDataType, oAllowNulls, bExcludeColumns)
		Else
			sSql = Me.GetSqlHeader(oDataType, oAllowNulls)
		End If

		Do Until sLine Is Nothing

			iTotalLines += 1

			' GetCustomSqlHeader already used the header line, so it is counted but not inserted.
			If bIgnoreFirstRow AndAlso iTotalLines = 1 Then GoTo NextLine

			Dim aFields As String()
			aFields = sLine.Split(CChar(Me.GetCsvDelimiter))

			Dim sInsertValues As String
			sInsertValues = ""

			' A line with no quote, while no quoted value is open, maps fields straight by index.
			' These fields are not trimmed.
			If sLine.IndexOf("""") = -1 AndAlso bIgnoreDoubleQuote = False Then

				Dim j As Integer
				For j = 0 To aFields.Length - 1

					' bExcludeColumns is set when some header field matched no column. Those
					' positions have no type entry and are dropped here.
					If bExcludeColumns AndAlso Not oDataType.ContainsKey(j) Then GoTo NextCsvField

					Dim sThisValue As String
					sThisValue = aFields(j) & ""

					Dim sThisDataType As String
					sThisDataType = CStr(oDataType.Item(j))

					Dim bThisAllowNull As Boolean
					bThisAllowNull = CBool(oAllowNulls.Item(j))

					If sInsertValues <> "" Then
						sInsertValues &= ", "
					End If

					If sThisValue = "" AndAlso (sThisDataType <> "S" Or (sThisDataType = "S" And bThisAllowNull)) Then
						sInsertValues &= "NULL"
					Else
						sInsertValues &= oDb.PadSqlValue(sThisValue, sThisDataType, Me.sDbName)
					End If

NextCsvField:
				Next

			Else
				Dim bSkipLine As Boolean = False
				Dim oNewFields As ArrayList
				' With a comma delimiter, 1,"a,b",c splits into four pieces: 1, "a, b" and c.
				' PadFieldsArray joins the middle two into a,b, giving three fields. If the line
				' ends while a quote is still open, bSkipLine comes back True.
				oNewFields = Me.PadFieldsArray(aFields, bSkipLine)

				' While a value is open, a line without a closing quote is added whole, with
				' doubled quotes undone, to the last held field after a line break. A line with a
				' closing quote completes that field and appends the rest as new fields. For
				' example, 1,"hello then world",2 ends as 1, hello plus line break plus world, and
				' 2.
				If bIgnoreDoubleQuote Then
					If Not Me.ContainsClosingDoubleQuote(aFields) Then
						aLines.Item(aLines.Count - 1) += vbNewLine & Replace(sLine, """""", """")
						bSkipLine = True
					Else
						oNewFields = Me.CompactListUntilQuote(oNewFields)
						aLines.Item(aLines.Count - 1) += vbNewLine & oNewFields.Item(0) & ""
						oNewFields.RemoveAt(0)
						aLines.AddRange(oNewFields)
						oNewFields = aLines
					End If
				Else
					' A quote opened on this line stays open, so the parsed fields are kept in
					' aLines for the next line.
					If bSkipLine Then
						aLines = oNewFields
					End If
				End If

				' Carries the open-quote state to the next line. While it is True no values are
				' built, so the check below skips the insert.
				bIgnoreDoubleQuote = bSkipLine

				If Not bIgnoreDoubleQuote Then

					Dim j As Integer
					j = 0
					For Each sThisValue As String In oNewFields

						If bExcludeColumns AndAlso Not oDataType.ContainsKey(j) Then GoTo NextOldCsvField

						Dim sThisDataType As String
						sThisDataType = CStr(oDataType.Item(j))

						Dim bThisAllowNull As Boolean
						bThisAllowNull = CBool(oAllowNulls.Item(j))

						If sInsertValues <> "" Then
							sInsertValues &= ", "
						End If

						If sThisValue = "" AndAlso (sThisDataType <> "S" Or (sThisDataType = "S" And bThisAllowNull)) Then
							sInsertValues &= "NULL"
						Else
							sInsertValues &= oDb.PadSqlValue(sThisValue, sThisDataType, Me.sDbName)
						End If
NextOldCsvField:
						j = j + 1
					Next

				End If

			End If

			' Nothing is inserted for held lines, or for lines whose every field was excluded.
			If Not sInsertValues = "" Then

				sInsertSql = "INSERT INTO " & Me.sFormattedTable & " (" & sSql & ") " & " VALUES (" & sInsertValues & ")"
				Dim sResult As String
				sResult = oDb.ExecuteCommand(sInsertSql, Me.iConnectionType, Me.sConnectionString)

				If Not sResult = "" Then
					If Not Me.sError = "" Then Me.sError &= vbNewLine
					Me.sError &= sResult & ", SQL: " & sInsertSql

					iTotalErrors += 1
					' The reader is closed before leaving early, which releases the upload stream.
					If iTotalErrors >= iMaxErrors Then oStreamReader.Close() : Exit Sub
				End If

			End If

NextLine:
			sLine = oStreamReader.ReadLine()

		Loop

		oStreamReader.Close()

	End Sub

	''' <summary>
	''' "t" selects tab. Any other value, including a missing form field, gives a comma.
	''' </summary>
	Private Function GetCsvDelimiter() As String
		If Me.sFieldTerm = "t" Then
			Return vbTab
		Else
			Return ","
		End If
	End Function

	''' <summary>
	''' Joins leading fields with the delimiter until one ends with a quote without starting with
	''' one. That joined text becomes a single field with its quotes stripped, and the remaining
	''' fields are copied unchanged. For example, world" and 2 become world and 2. If no field
	''' closes, the list comes back empty.
	''' </summary>
	Private Function CompactListUntilQuote(ByRef oList As ArrayList) As ArrayList

		Dim oNewList As ArrayList = New ArrayList()
		Dim bStartCsv As Boolean = False
		Dim sCsv As String = ""

		Dim sField As String
		For Each sField In oList
			If bStartCsv Then
				oNewList.Add(sField)
			Else
				If sCsv <> "" Then sCsv &= Me.GetCsvDelimiter()
				sCsv &= sField
				If Left(Trim(sField), 1) <> """" AndAlso Right(Trim(sField), 1) = """" Then
					bStartCsv = True
					oNewList.Add(Me.PadDoubleQuotes(sCsv))
				End If
			End If
		Next

		Return oNewList

	End Function

	''' <summary>
	''' True when any trimmed field ends with a quote but does not start with one, which is the
	''' shape of the tail of a value opened on an earlier line.
	''' </summary>
	Private Function ContainsClosingDoubleQuote(ByVal oLine() As String) As Boolean

		Dim i As Integer
		For i = 0 To oLine.Length - 1
			Dim sField As String
			sField = Trim(oLine(i) & "")
			If Left(sField, 1) <> """" AndAlso Right(sField, 1) = """" Then
				Return True
			End If
		Next

		Return False

	End Function

	''' <summary>
	''' A field wrapped in quotes is unwrapped. A field that only opens a quote absorbs the
	''' following fields through GetValueFromNextFields. Fields that call marked
	''' "&lt;&lt;&lt;Blank&gt;&gt;&gt;" are dropped. Only that call sets bSkipLine, so the flag
	''' reports whether the last opened quote stayed unclosed.
	''' </summary>
	Private Function PadFieldsArray(ByVal oLine() As String, ByRef bSkipLine As Boolean) As ArrayList

		Dim sField As String
		Dim oResult As ArrayList
		oResult = New ArrayList()

		Dim i As Integer
		For i = 0 To oLine.Length - 1

			sField = oLine(i) & ""

			If sField <> "<<<Blank>>>" Then

				If Left(sField, 1) = """" AndAlso Right(sField, 1) = """" Then
					sField = Me.PadDoubleQuotes(sField)
				ElseIf Left(sField, 1) = """" Then

					sField &= Me.GetValueFromNextFields(oLine, i + 1, bSkipLine)
					sField = Me.PadDoubleQuotes(sField)

				End If

				oResult.Add(sField)

			End If

		Next

		Return oResult

	End Function

	''' <summary>
	''' Appends fields from iStart, each prefixed with the delimiter, and marks them
	''' "&lt;&lt;&lt;Blank&gt;&gt;&gt;" in the caller's array so PadFieldsArray skips them. It stops
	''' at the first field ending in a quote and clears bSkipLine. Otherwise it sets bSkipLine True,
	''' including when iStart is past the end.
	''' </summary>
	Private Function GetValueFromNextFields(ByRef oLine() As String, ByVal iStart As Integer, ByRef bSkipLine As Boolean) As String

		If oLine.Length <= iStart Then
			bSkipLine = True
			Return ""
		End If

		Dim sReturn As String
		Dim sDelimiter As String
		Dim sField As String

		sDelimiter = Me.GetCsvDelimiter()
		sReturn = ""

		Dim i As Integer
		For i = iStart To oLine.Length - 1

			sField = oLine(i) & ""

			If sField <> "<<<Blank>>>" Then

				sReturn &= sDelimiter & sField
				oLine(i) = "<<<Blank>>>"

				If Right(sField, 1) = """" Then
					bSkipLine = False
					Return sReturn
				End If

			End If

		Next

		bSkipLine = True
		Return sReturn

	End Function

	''' <summary>
	''' Removes one leading and/or one trailing quote, then turns each doubled quote into one. For
	''' example, "say ""hi""" becomes say "hi".
	''' </summary>
	Private Function PadDoubleQuotes(ByVal s As String) As String

		If Left(s, 1) = """" AndAlso Right(s, 1) = """" Then
			s = s.Substring(1, s.Length - 2)
		ElseIf Left(s, 1) = """" Then
			s = s.Substring(1, s.Length - 1)
		ElseIf Right(s, 1) = """" Then
			s = s.Substring(0, s.Length - 1)
		End If

		Return Replace(s, """""", """")

	End Function

	''' <summary>
	''' Reads only the schema, through a query that returns no rows, and keys type code and
	''' nullability by column ordinal. The returned column list follows table order, so positional
	''' data must follow it too.
	''' </summary>
	Private Function GetSqlHeader(ByRef oDataType As Hashtable, ByRef oAllowNulls As Hashtable) As String

		Dim sReturn As String
		sReturn = ""

		Dim sSql As String
		Dim oDb As DbManager
		oDb = New DbManager(Application)

		sSql = "select * from " & Me.sFormattedTable & " where 1=0"
		Dim oDr As GenericDataReader
		oDr = New GenericDataReader(Application)
		oDr.SetCommonDataReader(sSql, Me.sConnectionString, Me.iConnectionType)

		Dim oSchemaTable As DataRowCollection = oDr.GetSchemaTable()

		Dim i As Integer
		For i = 0 To oSchemaTable.Count - 1

			Dim s As String = CStr(oSchemaTable(i).Item("ColumnName"))
			Dim sDataType As String = oDb.GetDataType(oSchemaTable(i).Item("DATATYPE").FullName)
			Dim bAllowNull As Boolean = CBool(oSchemaTable(i).Item("AllowDBNull"))

			oDataType.Add(i, sDataType)
			oAllowNulls.Add(i, bAllowNull)

			If sReturn <> "" Then sReturn &= ", "
			sReturn &= oDb.PadColumnName(s, Me.sDbName, False)

		Next

		oDr.Close()

		Return sReturn

	End Function


	''' <summary>
	''' Matches each header field, trimmed and case-insensitively, to table columns. The type tables
	''' are keyed by the field's position in the header line, and the column list follows header
	''' order. A header field with no matching column sets bExcludeColumns so data rows drop that
	''' position. For example, header id,note,extra on a table with ID and NOTE gives keys 0 and 1
	''' and excludes position 2.
	''' </summary>
	Private Function GetCustomSqlHeader(ByVal sHeaderLine As String, ByRef oDataType As Hashtable, ByRef oAllowNulls As Hashtable, ByRef bExcludeColumns As Boolean) As String

		Dim sReturn As String
		sReturn = ""

		Dim sSql As String
		Dim oDb As DbManager
		oDb = New DbManager(Application)

		sSql = "select * from " & Me.sFormattedTable & " where 1=0"
		Dim oDr As GenericDataReader
		oDr = New GenericDataReader(Application)
		oDr.SetCommonDataReader(sSql, Me.sConnectionString, Me.iConnectionType)

		Dim oSchemaTable As DataRowCollection = oDr.GetSchemaTable()


		Dim aHeaderField As String() = sHeaderLine.Split(CChar(Me.GetCsvDelimiter))

		Dim i As Integer
		Dim j As Integer
		For i = 0 To aHeaderField.Length - 1

			Dim s As String = Trim(aHeaderField(i) & "")
			Dim bFound As Boolean = False

			For j = 0 To oSchemaTable.Count - 1

				Dim sColumn As String = Trim(oSchemaTable(j).Item("ColumnName"))

				If LCase(s) = LCase(sColumn) Then

					Dim sDataType As String = oDb.GetDataType(oSchemaTable(j).Item("DATATYPE").FullName)
					Dim bAllowNull As Boolean = CBool(oSchemaTable(j).Item("AllowDBNull"))

					oDataType.Add(i, sDataType)
					oAllowNulls.Add(i, bAllowNull)

					If sReturn <> "" Then sReturn &= ", "
					sReturn &= oDb.PadColumnName(sColumn, Me.sDbName, False)

					bFound = True

				End If

			Next

			If Not bFound Then bExcludeColumns = True

		Next

		oDr.Close()

		Return sReturn

	End Function


	''' <summary>
	''' Uses the same schema lookup, but walks the given names in order. Names with no matching
	''' column are left out of both the list and the tables.
	''' </summary>
	Private Function GetSqlHeader(ByVal oColumns As ArrayList, ByRef oDataType As Hashtable, ByRef oAllowNulls As Hashtable) As String

		Dim sReturn As String
		sReturn = ""

		Dim sSql As String
		Dim oDb As DbManager
		oDb = New DbManager(Application)

		sSql = "select * from " & Me.sFormattedTable & " where 1=0"
		Dim oDr As GenericDataReader
		oDr = New GenericDataReader(Application)
		oDr.SetCommonDataReader(sSql, Me.sConnectionString, Me.iConnectionType)

		Dim oSchemaTable As DataRowCollection = oDr.GetSchemaTable()

		Dim i As Integer
		For Each s As String In oColumns

			For i = 0 To oSchemaTable.Count - 1

				Dim sColumn As String = oSchemaTable(i).Item("ColumnName")

				If LCase(Trim(s)) = LCase(Trim(sColumn)) Then

					Dim sDataType As String = oDb.GetDataType(oSchemaTable(i).Item("DATATYPE").FullName)
					Dim bAllowNull As Boolean = CBool(oSchemaTable(i).Item("AllowDBNull"))

					' Keyed by the file's own name, which the callers look up.
					oDataType.Add(s, sDataType)
					oAllowNulls.Add(s, bAllowNull)

					If sReturn <> "" Then sReturn &= ", "
					sReturn &= oDb.PadColumnName(sColumn, Me.sDbName, False)

				End If

			Next

		Next

		oDr.Close()

		Return sReturn

	End Function

End Class
