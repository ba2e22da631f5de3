' Looks up one column's metadata for the table and column named in the query string and stores it
' in the public fields. Page_Load picks a routine by the engine name in sDbName. The SQL
' Server/MySql, DB2 and Oracle routines first read the engine's catalog view. Except for Oracle,
' they then run a zero-row select on the table to read key and auto-increment flags from its
' column description. The Access routine reads everything from that description. Fields keep their
' initial values when no branch runs or nothing matches.
Imports System.Data
Imports System.Data.OleDb
Imports System.Math

Public Class DbAdminViewColumn
	Inherits DbAdminBase
	Public sColumnName As String = ""
	Public sDataType As String = ""
	''' <summary>
	''' These initial values stay in place when no routine runs or no catalog row matches, so the
	''' page then shows size 50, precision 18 and scale 0.
	''' </summary>
	Public sColumnSize As String = "50"
	Public sDefaultValue As String = ""
	Public sPrecision As String = "18"
	Public sScale As String = "0"
	Public bAllowDBNull As Boolean = False
	Public bIsKey As Boolean = False
	Public bIsAutoIncrement As Boolean = False

	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		RestoreSession(False, True)
		sTableName = Request.QueryString("table")
		sConnectionId = Request.QueryString("connectionId")
		sColumnName = Request.QueryString("column")
		' Without a connection id nothing is looked up, and every field keeps its initial value.
		If (sConnectionId <> "") Then
			SetConnection()
			' retrieve connection string and db name
			UpdateConnectionStringDb()

			If (sTableName <> "" AndAlso sColumnName <> "") Then
				' Any engine name starting with SQL, plus MySql, shares the INFORMATION_SCHEMA
				' routine; unrecognised names leave the defaults untouched.
				If (Left(sDbName, 3) = "SQL" OrElse sDbName = "MySql") Then
					SetColumnInfo_SqlServer()
				ElseIf (sDbName = "DB2") Then
					SetColumnInfo_Db2()
				ElseIf (sDbName = "ORA") Then
					SetColumnInfo_Ora()
				ElseIf (sDbName = "JET") Then
					SetColumnInfo_Access()
				End If
			End If
		End If

	End Sub

	Private Sub SetColumnInfo_Db2()
		Dim dr As New GenericDataReader(Application)
		Dim oDbManager As New DbManager(Application)
		Dim sSql As String
		Dim oDRC As DataRowCollection
		Dim i As Integer

		' first try generic method
		sSql = "SELECT TYPENAME, LENGTH, SCALE, DEFAULT, NULLS, IDENTITY FROM SYSCAT.COLUMNS"
		' An unqualified name is matched in every non-system schema. If several schemas hold that
		' table, the loop keeps the values of the last row read.
		If (sTableName.IndexOf(".") = -1) Then
			sSql = sSql & " WHERE TABNAME = '" & oDbManager.PadQuotes(sTableName) & "' AND NOT TABSCHEMA IN ('SYSCAT', 'SYSIBM', 'SYSIBMADM', 'SYSSTAT', 'SYSTOOLS')"
		Else
			sSql = sSql & " WHERE concat(concat(TABSCHEMA,'.'), TABNAME) = '" & oDbManager.PadQuotes(sTableName) & "'"
		End If
		sSql = sSql & " AND COLNAME = '" & oDbManager.PadQuotes(sColumnName) & "'"
		dr.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
		While dr.Read()
			sDataType = dr.GetValue(dr.GetOrdinal("TYPENAME"))
			bAllowDBNull = (dr.GetValue(dr.GetOrdinal("NULLS")) = "Y")
			sColumnSize = dr.GetValue(dr.GetOrdinal("LENGTH"))
			sDefaultValue = dr.GetValue(dr.GetOrdinal("DEFAULT"))
			' For DECIMAL the LENGTH column carries the precision, so it moves to sPrecision and
			' the size is blanked; every other type blanks the precision instead.
			If sDataType = "DECIMAL" Then
				sPrecision = sColumnSize
				sColumnSize = ""
			Else
				sPrecision = ""
			End If
			sScale = dr.GetValue(dr.GetOrdinal("SCALE"))
		End While
		dr.Close()

		' get basic information
		sSql = "select * from " & oDbManager.PadColumnName(sTableName, sDbName, True) & " where 0=1"
		oDbManager.bKeyInfo = True
		oDRC = oDbManager.GetDataRowCollection(sSql, sConnectionString, iConnectionType)
		For i = 0 To oDRC.Count - 1
			' This is an exact, case-sensitive match; appending an empty string turns a null
			' ColumnName into "" before comparing.
			If sColumnName = oDRC(i)("ColumnName") & "" Then
				bIsKey = oDRC(i)("IsKey")
				bIsAutoIncrement = oDRC(i)("IsAutoIncrement")
				Exit For
			End If
		Next
	End Sub

	''' <summary>
	''' Access gets every value from the column description, so sDefaultValue stays empty and
	''' sPrecision and sScale keep 18 and 0.
	''' </summary>
	Private Sub SetColumnInfo_Access()
		Dim oDbManager As New DbManager(Application)
		Dim sSql As String
		Dim oDRC As DataRowCollection
		Dim i As Integer
		Dim sCol As String
		sSql = "select * from " & oDbManager.PadColumnName(sTableName, sDbName, True) & " where 0=1"
		oDbManager.bKeyInfo = True
		oDRC = oDbManager.GetDataRowCollection(sSql, sConnectionString, iConnectionType)
		For i = 0 To oDRC.Count - 1
			sCol = oDRC(i)("ColumnName")
			' Unlike the other routines, this match ignores case and surrounding spaces.
			If LCase(Trim(sCol)) = LCase(Trim(sColumnName)) Then
				sColumnSize = oDRC(i)("ColumnSize")
				' DATATYPE holds a .NET type, so System.Int32 becomes Integer through
				' PadAccessDataType.
				sDataType = PadAccessDataType(oDRC(i)("DATATYPE").FullName(), sColumnSize)
				bAllowDBNull = oDRC(i)("AllowDBNull")
				bIsKey = oDRC(i)("IsKey")
				bIsAutoIncrement = oDRC(i)("IsAutoIncrement")
				Exit For
			End If
		Next
	End Sub
	''' <summary>
	''' Maps .NET type names to Access-style names after stripping the System. prefix. Decimal
	''' becomes Currency only when the size is 8, so a Decimal of size 16 stays Decimal, and
	''' unmapped types such as String pass through unchanged.
	''' </summary>
	Private Function PadAccessDataType(ByVal sDataType As String, ByVal sColumnSize As String) As String
		sDataType = Replace(sDataType, "System.", "")
		If sDataType = "Decimal" AndAlso sColumnSize = "8" Then
			Return "Currency"
		ElseIf sDataType = "Int16" Then
			Return "Short"
		ElseIf sDataType = "Int32" Then
			Return "Integer"
		ElseIf sDataType = "Int64" Then
			Return "Long"
		ElseIf sDataType = "DateTime" Then
			Return "Date"
		Else
			Return sDataType
		End If
	End Function

	Private Sub SetColumnInfo_SqlServer()
		' Unqualified SQL Server names get the dbo schema so they can match TABLE_SCHEMA + '.' +
		' TABLE_NAME below. This rewrites the sTableName field for the rest of the request. MySql
		' keeps the plain name and matches on TABLE_NAME in the page's database.
		If (Left(sDbName, 3) = "SQL" AndAlso sTableName.IndexOf(".") = -1) Then
			sTableName = "dbo." & sTableName
		End If
		Dim dr As New GenericDataReader(Application)
		Dim oDbManager As New DbManager(Application)
		Dim sSql As String
		Dim oDRC As DataRowCollection
		Dim i As Integer

		' first try generic method
		sSql = "select * from INFORMATION_SCHEMA.COLUMNS " & _
			" where TABLE_NAME = '" & oDbManager.PadQuotes(sTableName) & "'" & _
			" AND COLUMN_NAME = '" & oDbManager.PadQuotes(sColumnName) & "'"
		' MySql narrows the search to the page's database when one is known; otherwise a
		' same-named table in any schema can match, and the last row read wins.
		If (sDbName = "MySql" AndAlso sDatabaseName <> "") Then sSql &= " AND TABLE_SCHEMA = '" & oDbManager.PadQuotes(sDatabaseName) & "'"
		' SQL engines replace the whole query so that the dbo-qualified name can be matched
		' against schema plus table.
		If (Left(sDbName, 3) = "SQL") Then
			sSql = "select * from INFORMATION_SCHEMA.COLUMNS " & _
				" where TABLE_SCHEMA + '.' + TABLE_NAME = '" & oDbManager.PadQuotes(sTableName) & "'" & _
				" AND COLUMN_NAME = '" & oDbManager.PadQuotes(sColumnName) & "'"
		End If
		dr.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
		' The Finally block closes the reader even if reading a field throws.
		Try
			While dr.Read()
				sDataType = dr.GetValue(dr.GetOrdinal("DATA_TYPE"))
				bAllowDBNull = (dr.GetValue(dr.GetOrdinal("IS_NULLABLE")) = "YES")
				sColumnSize = dr.GetValue(dr.GetOrdinal("CHARACTER_MAXIMUM_LENGTH"))
				sDefaultValue = dr.GetValue(dr.GetOrdinal("COLUMN_DEFAULT"))
				sPrecision = dr.GetValue(dr.GetOrdinal("NUMERIC_PRECISION"))
				sScale = dr.GetValue(dr.GetOrdinal("NUMERIC_SCALE"))
			End While
		Finally
			dr.Close()
		End Try

		' get basic information
		sSql = "select * from " & oDbManager.PadColumnName(sTableName, sDbName, True) & " where 0=1"
		oDbManager.bKeyInfo = True
		oDRC = oDbManager.GetDataRowCollection(sSql, sConnectionString, iConnectionType)
		For i = 0 To oDRC.Count - 1
			If sColumnName = oDRC(i)("ColumnName") & "" Then
				bIsKey = oDRC(i)("IsKey")
				bIsAutoIncrement = oDRC(i)("IsAutoIncrement")
				Exit For
			End If
		Next

		' For these two types the reported length is dropped, leaving no size to show.
		If (sDataType = "text" OrElse sDataType = "image") Then
			sColumnSize = ""
		End If
	End Sub

	Private Sub SetColumnInfo_Ora()
		Dim dr As New GenericDataReader(Application)
		Dim oDbManager As New DbManager(Application)
		' The optional db parameter acts as the owner: table T with db HR becomes HR.T, which
		' matches OWNER.TABLE_NAME below.
		Dim sDb As String = Trim(Request.QueryString("db") & "")
		If (sTableName.IndexOf(".") = -1 AndAlso sDb <> "") Then
			sTableName = sDb & "." & sTableName
		End If
		Dim sSql As String

		' first try generic method
		sSql = "select DATA_TYPE, NULLABLE, DATA_LENGTH, DATA_PRECISION, DATA_SCALE, DATA_DEFAULT from ALL_TAB_COLUMNS " & _
			" where CONCAT(CONCAT(OWNER,'.'), TABLE_NAME) = '" & oDbManager.PadQuotes(sTableName) & "'" & _
			" AND COLUMN_NAME = '" & oDbManager.PadQuotes(sColumnName) & "'"
		dr.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
		While dr.Read()
			sDataType = dr.GetValue(dr.GetOrdinal("DATA_TYPE"))
			bAllowDBNull = (dr.GetValue(dr.GetOrdinal("NULLABLE")) = "Y")
			sColumnSize = dr.GetValue(dr.GetOrdinal("DATA_LENGTH"))
			sDefaultValue = dr.GetValue(dr.GetOrdinal("DATA_DEFAULT"))
			sPrecision = dr.GetValue(dr.GetOrdinal("DATA_PRECISION"))
			sScale = dr.GetValue(dr.GetOrdinal("DATA_SCALE"))
		End While
		dr.Close()

		' Any row means the column belongs to the table's primary key constraint. Oracle never
		' sets bIsAutoIncrement, so it stays False.
		sSql = "SELECT cols.column_name FROM all_constraints p, all_cons_columns cols WHERE CONCAT(CONCAT(p.OWNER,'.'), p.TABLE_NAME) = '" & oDbManager.PadQuotes(sTableName) & "' AND p.constraint_type = 'P' AND p.constraint_name = cols.constraint_name AND p.owner = cols.owner AND cols.column_name = '" & oDbManager.PadQuotes(sColumnName) & "'"
		dr.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
		While dr.Read()
			bIsKey = True
		End While
		dr.Close()
	End Sub
End Class
