''' <summary>
''' Fetches and shows the source of a stored procedure, function or trigger named by the "sp" query
''' value. It also turns that source into a script that replaces the object when run. Page_Load sets
''' the connection, pads the name with DbManager.PadColumnName into sSpName, and has SetViewSql read
''' the definition from the catalog of the detected engine into sViewSql; an exception lands in
''' sError instead. PadEditSql rewrites the CREATE header per engine. The "type" query value steers
''' both: "f" for function, "t" for trigger, anything else for procedure. sReturnDataType is filled
''' only by SetViewSql's MySql branch and read by PadEditSql's function case, so SetViewSql must run
''' first.
''' </summary>
Public Class viewSP
	Inherits DbAdminBase

	Protected sViewSql As String = ""
	Protected sError As String = ""
	Private sSpName As String
	Private sReturnDataType As String = "" ' only for MySQL function

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		RestoreSession(False, True)

		sTableName = Request.QueryString("sp")
		sConnectionId = Request.QueryString("connectionId")

		SetConnection()
		UpdateConnectionStringDb()

		Dim oDbManager As New DbManager(Application)
		' The padded sSpName is used in the SQL Server, DB2 and ORA lookups and in the MySql DROP
		' lines; the MySql lookup and some generated headers use the raw sTableName.
		sSpName = oDbManager.PadColumnName(Trim(sTableName), sDbName, False)

		Try
			SetViewSql()
		Catch ex As Exception
			' Only the message is kept; sViewSql holds whatever was built before the failure.
			sError = ex.Message
		End Try
	End Sub

	Function PadEditSql(ByVal s As String) As String
		Dim sType As String = Request.QueryString("type") & ""
		Dim sObjectType As String = "PROCEDURE"
		If sType = "f" Then
			sObjectType = "FUNCTION"
		ElseIf sType = "t" Then
			sObjectType = "TRIGGER"
		End If

		If Left(sDbName, 3) = "SQL" Then
			' The text compare matches any case and replaces only the first occurrence, the header.
			Return Replace(s, "CREATE " & sObjectType, "ALTER " & sObjectType, , 1, CompareMethod.Text)
		ElseIf sDbName = "DB2" Then
			' As with ALTER above, only the first header match in any case is rewritten, giving
			' CREATE OR REPLACE.
			Return Replace(s, "CREATE " & sObjectType, "CREATE OR REPLACE " & sObjectType, , 1, CompareMethod.Text)
		ElseIf sDbName = "MySql" Then
			' The Replace here uses the default binary compare, so only an uppercase "CREATE
			' TRIGGER" is rewritten; the lowercase "create trigger" that SetViewSql builds is left
			' as it is.
			If sType = "t" Then ' Trigger
				' MySql don't have alter command
				Return "DROP " & sObjectType & " IF EXISTS " & sSpName & vbCrLf & "GO" & vbCrLf & Replace(s, "CREATE " & sObjectType, "ALTER " & sObjectType, , 1) & vbCrLf
			ElseIf sType = "f" Then ' Function
				' ROUTINE_DEFINITION holds only the body, so the header is rebuilt with an empty
				' parameter list. For name f1 returning int this gives "DROP FUNCTION IF EXISTS
				' f1", "GO", "CREATE FUNCTION f1() RETURNS int", then the body and ";".
				Return "DROP " & sObjectType & " IF EXISTS " & sSpName & vbCrLf & "GO" & vbCrLf & "CREATE " & sObjectType & " " &
					sSpName & "() RETURNS " & sReturnDataType & vbCrLf & s & ";"
			Else ' Procedure
				Return "DROP " & sObjectType & " IF EXISTS " & sSpName & vbCrLf & "GO" & vbCrLf & "CREATE " & sObjectType & " " & _
					sSpName & "()" & vbCrLf & s & ";"
			End If
		End If

		' Other engines, ORA among them, get the text unchanged; SetViewSql already starts ORA
		' text with CREATE OR REPLACE.
		Return s
	End Function

	''' <summary>
	''' Doubles single quotes so a name can sit inside a quoted SQL literal: O'Neil becomes O''Neil,
	''' and a Nothing input becomes "".
	''' </summary>
	Private Function SqlLiteral(ByVal s As String) As String
		Return Replace(s & "", "'", "''")
	End Function

	Private Sub SetViewSql()
		' A blank name leaves sViewSql at its initial "".
		If sTableName = "" Then Exit Sub
		sViewSql = ""

		Dim sType As String = Request.QueryString("type") & ""

		Dim oGdr As New GenericDataReader(Application)
		Dim sSql As String = ""
		If Left(sDbName, 3) = "SQL" Then
			' sp_helptext returns the definition as several rows of text, which are joined in
			' order.
			sSql = "sp_helptext '" & SqlLiteral(sSpName) & "'"
			oGdr.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
			While oGdr.Read
				sViewSql &= oGdr.GetValue(0)
			End While
			oGdr.Close()
		ElseIf sDbName = "DB2" Then
			If sType = "f" Then
				' DB2 catalogs are matched on schema.name, so the padded name must carry the
				' schema in that form.
				sSql = "select TEXT from SYSCAT.ROUTINES where CONCAT(CONCAT(ROUTINESCHEMA,'.'), ROUTINENAME) = '" & SqlLiteral(sSpName) & "'"
			ElseIf sType = "t" Then
				sSql = "select TEXT from SYSCAT.TRIGGERS  where CONCAT(CONCAT(TABSCHEMA,'.'), TRIGNAME) = '" & SqlLiteral(sSpName) & "'"
			Else
				sSql = "select TEXT from SYSCAT.PROCEDURES  where CONCAT(CONCAT(PROCSCHEMA,'.'), PROCNAME) = '" & SqlLiteral(sSpName) & "'"
			End If
			oGdr.SetCommonDataReader(sSql, sConnectionString, iConnectionType)
			While oGdr.Read
				sViewSql &= oGdr.GetValue(0)
			End While
			oGdr.Close()
		ElseIf sDbName = "ORA" Then
			Dim sOwner As String = Request.QueryString("db")

			If sType = "t" Then ' Trigger
				sSql = "select trigger_type, TRIGGERING_EVENT, table_name, TRIGGER_BODY from dba_triggers where trigger_name = '" & SqlLiteral(sSpName) & _
					"' AND owner = '" & SqlLiteral(sOwner) & "'"
			Else
				sSql = "select TEXT from all_source where name = '" & SqlLiteral(sSpName) & _
					"' AND owner = '" & SqlLiteral(sOwner) & "' ORDER BY line"
			End If

			' ChunkSize=2000 is added only when the connection string has no ChunkSize setting,
			' with a ";" separator if needed: "Data Source=x" becomes "Data
			' Source=x;ChunkSize=2000". The change stays in sConnectionString.
			If sConnectionString.ToLower.IndexOf("chunksize") = -1 Then
				If Right(Trim(sConnectionString), 1) <> ";" Then sConnectionString &= ";"
				sConnectionString &= "ChunkSize=2000"
			End If

			oGdr.SetCommonDataReader(sSql, sConnectionString, iConnectionType)

			If sType = "t" Then ' Trigger
				If oGdr.Read Then

					Dim sOnTable As String = oGdr.GetValue(oGdr.GetOrdinal("table_name"))
					Dim sEvent As String = oGdr.GetValue(oGdr.GetOrdinal("TRIGGERING_EVENT"))

					Dim sTriggerType As String = oGdr.GetValue(oGdr.GetOrdinal("trigger_type"))
					' "BEFORE EACH ROW" gives "BEFORE" and a FOR EACH ROW clause; "AFTER STATEMENT"
					' gives "AFTER" and no clause; "INSTEAD OF" stays whole.
					Dim sTriggerTime As String = Replace(Replace(sTriggerType, " EACH ROW", ""), " STATEMENT", "")
					Dim sTriggerStep As String = IIf(sTriggerType.EndsWith("EACH ROW"), "FOR EACH ROW", "")

					' The trigger header is built from the owner in the "db" query value and the
					' raw name, with FOR EACH ROW on its own line when the type asks for it.
					Me.sViewSql = "CREATE OR REPLACE TRIGGER " & sOwner & "." & sTableName & vbLf
					Me.sViewSql &= sTriggerTime & " " & sEvent & " on " & sOwner & "." & sOnTable & " " & vbLf
					Me.sViewSql &= sTriggerStep & vbLf
					Me.sViewSql &= oGdr.GetValue(oGdr.GetOrdinal("TRIGGER_BODY"))

				End If ' Trigger
			Else
				' all_source gives one row per source line, ordered by line, and these are joined
				' into one text.
				While oGdr.Read()
					sViewSql &= oGdr.GetValue(0)
				End While

				If sViewSql <> "" Then
					' Owner qualification: "P1 as" becomes "HR.P1 as" and "P1" in quotes becomes
					' HR."P1" when the owner is HR. All matches are replaced, in any case.
					sViewSql = Replace(sViewSql, sSpName & " as", sOwner & "." & sSpName & " as", , , CompareMethod.Text)
					Dim sName As String = """" & sSpName & """"
					sViewSql = Replace(sViewSql, sName, sOwner & "." & sName, , , CompareMethod.Text)
					' all_source text starts with the object kind, such as PROCEDURE, so the
					' prefix makes it a runnable statement.
					sViewSql = "CREATE OR REPLACE " & sViewSql
				End If
			End If

			oGdr.Close()

		ElseIf sDbName = "MySql" Then
			' Backslashes are doubled first because MySQL string literals treat a backslash as an
			' escape, then quotes are doubled.
			Dim sNameLiteral As String = SqlLiteral(Replace(sTableName & "", "\", "\\"))
			sSql = "select ROUTINE_DEFINITION, DTD_IDENTIFIER from INFORMATION_SCHEMA.ROUTINES where ROUTINE_NAME = '" & sNameLiteral & "'"
			If sType = "t" Then
				sSql = "select EVENT_OBJECT_TABLE, EVENT_MANIPULATION, ACTION_TIMING, ACTION_STATEMENT " & _
					" from INFORMATION_SCHEMA.TRIGGERS where TRIGGER_NAME = '" & sNameLiteral & "'"
			End If
			' The schema filter is added only when a database is selected; the column is
			' TRIGGER_SCHEMA or ROUTINE_SCHEMA to match the queried view.
			If sDatabaseName <> "" Then sSql &= " and " & IIf(sType = "t", "TRIGGER", "ROUTINE") & "_SCHEMA = '" & SqlLiteral(Replace(sDatabaseName, "\", "\\")) & "'"

			oGdr.SetCommonDataReader(sSql, sConnectionString, iConnectionType)

			' Only the first matching row is used; with no match sViewSql stays "".
			If oGdr.Read() Then
				If sType = "t" Then ' Trigger
					Dim sOnTable As String = oGdr.GetValue(oGdr.GetOrdinal("EVENT_OBJECT_TABLE"))
					Dim sEvent As String = oGdr.GetValue(oGdr.GetOrdinal("EVENT_MANIPULATION"))
					Dim sTime As String = oGdr.GetValue(oGdr.GetOrdinal("ACTION_TIMING"))

					' Backticks quote the trigger and table names; MySql triggers are always
					' written as row-level here.
					Me.sViewSql = "create trigger `" & sTableName & "` " & sTime & " " & sEvent & " on `" & sOnTable & "` " & vbCrLf
					Me.sViewSql &= "for each row "
					Me.sViewSql &= oGdr.GetValue(oGdr.GetOrdinal("ACTION_STATEMENT"))
				Else
					' Procedure or Function
					sViewSql = oGdr.GetValue(oGdr.GetOrdinal("ROUTINE_DEFINITION"))
					' Kept for PadEditSql, which puts it after RETURNS when rebuilding a function
					' header.
					sReturnDataType = oGdr.GetValue(oGdr.GetOrdinal("DTD_IDENTIFIER"))
				End If
			End If

			oGdr.Close()

		End If
	End Sub

End Class
