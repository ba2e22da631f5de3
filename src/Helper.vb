Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI.WebControls

Public Class Helper
    ''' <summary>
    ''' Application state that supplies the "connectionString", "CommandTimeout" and "DateFormat"
    ''' settings; it stays Nothing when the connection constructor is used.
    ''' </summary>
    Dim _Application As HttpApplicationState = Nothing
    ''' <summary>
    ''' Caller-owned open connection. When set, GetDataReader and GetTable run on it and leave it
    ''' open, except that a failed GetDataReader closes it.
    ''' </summary>
    Dim _cn As OleDbConnection = Nothing

    ''' <summary>
    ''' Reads application state from the current request, so this form only works while an HTTP
    ''' request is being handled.
    ''' </summary>
    Sub New()
        _Application = HttpContext.Current.Application
    End Sub

    Sub New(ByRef oApp As HttpApplicationState)
        _Application = oApp
    End Sub

    ''' <summary>
    ''' This form leaves _Application Nothing, so GetSingleSqlValue, ExecuteCommand, UpdateTable,
    ''' PadDate and GetTable without a connection string will fail on an object built this way.
    ''' </summary>
    Sub New(ByRef cn As OleDbConnection)
        _cn = cn
    End Sub

    Public Function GetDataReader(ByVal sSql As String) As OleDbDataReader
        Dim Cmd As OleDbCommand
        Dim cn As OleDbConnection

        ' With no shared connection, a private one is opened here from the application's
        ' connection string.
        If _cn Is Nothing Then
            cn = New OleDbConnection(_Application("connectionString"))
            cn.Open()
        Else
            cn = _cn
        End If

        Cmd = New OleDbCommand(sSql, cn)

        Dim sMsg As String
        Try
            ' CloseConnection ties the private connection's lifetime to the reader, so the
            ' caller's closing the reader also closes it. A shared connection is left open for its
            ' owner.
            If _cn Is Nothing Then
                Return Cmd.ExecuteReader(CommandBehavior.CloseConnection)
            End If
            Return Cmd.ExecuteReader()
        Catch ex As Exception
            sMsg = ex.Message
            ' The close is wrapped so a failure while closing cannot hide the original error. The
            ' SQL text is appended to that error's message.
            Try
                cn.Close()
            Catch ex2 As Exception
            End Try
            Throw New Exception(sMsg & "; SQL: " & sSql)
        End Try

    End Function

    ''' <summary>
    ''' Always opens its own connection and hands it to the reader, so closing the reader releases
    ''' it.
    ''' </summary>
    Public Function GetDataReader(ByVal sSql As String, ByVal sConnection As String) As OleDbDataReader
        Dim cn As New OleDbConnection(sConnection)
        Dim Cmd As New OleDbCommand(sSql, cn)

        cn.Open()
        Try
            Cmd.CommandTimeout = GetCommandTimeout()
            Return Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            cn.Close()
            Throw New Exception(ex.Message & "; SQL: " & sSql)
        End Try

    End Function


    ''' <summary>
    ''' Falls back to 30 seconds when the setting is blank or not an integer. It also falls back
    ''' when _Application is Nothing, because that lookup throws inside the Try.
    ''' </summary>
    Private Function GetCommandTimeout() As Integer
        Dim iResult As Integer = 30
        Try
            Dim sCommandTimeout As String = _Application("CommandTimeout") & ""
            If sCommandTimeout <> "" Then
                iResult = Convert.ToInt32(sCommandTimeout)
            End If
        Catch ex As Exception
        End Try
        Return iResult
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as text; a missing row or a database null becomes
    ''' "" through the concatenation.
    ''' </summary>
    Public Function GetSingleSqlValue(ByVal sSql As String) As String
        Dim cn As New OleDbConnection(_Application("connectionString"))
        Dim Cmd As New OleDbCommand(sSql, cn)

        cn.Open()
        Dim sValue As String
        Try
            sValue = Cmd.ExecuteScalar & ""
        Catch ex As Exception
            cn.Close()
            Throw New Exception(ex.Message & "; SQL: " & sSql)
        End Try

        cn.Close()

        Return sValue
    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows on a connection opened and closed just for this call.
    ''' </summary>
    Public Sub ExecuteCommand(ByVal sSql As String)
        Dim cn As New OleDbConnection(_Application("connectionString"))
        Dim Cmd As New OleDbCommand(sSql, cn)

        cn.Open()
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            cn.Close()
            Throw New Exception(ex.Message & "; SQL: " & sSql)
        End Try


        cn.Close()

    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a SQL string literal, e.g. it's becomes
    ''' it''s. An empty input returns "".
    ''' </summary>
    Public Function PadQuotes(ByVal sValue As String) As String
        If sValue = "" Then
            Return ""
        End If
        Return (sValue & "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Column 0 is the option value and column 1, when present, the display text. With a single
    ''' column both are the same.
    ''' </summary>
    Public Function GetSelect(ByVal sSql As String, ByRef selectedItem As String) As String
        Dim oRs As OleDbDataReader
        Dim oSB As New System.Text.StringBuilder
        Dim bMultipleValue As Boolean
        Dim Key As String
        Dim sValue As String
        Dim sSelected As String = ""

        oRs = GetDataReader(sSql)
        bMultipleValue = oRs.FieldCount > 1
        While oRs.Read
            Key = oRs.GetValue(0) & ""
            If bMultipleValue Then
                sValue = oRs.GetValue(1) & ""
            Else
                sValue = Key
            End If
            ' The match is checked before the default is assigned. With rows (1,"A"),(2,"B") and a
            ' blank selectedItem, no option is marked SELECTED, but the caller's variable comes
            ' back as "1".
            If Trim(Key) = Trim(selectedItem) Then
                sSelected = " SELECTED "
            End If
            If Trim(selectedItem) = "" Then
                selectedItem = Key
            End If
            oSB.Append("<OPTION " & sSelected & " value=""" & HttpUtility.HtmlEncode(Key) & """>" & HttpUtility.HtmlEncode(sValue) & "</OPTION>" & vbCrLf)
            sSelected = ""
        End While
        oRs.Close()
        Return oSB.ToString
    End Function

    ''' <summary>
    ''' Same output as the overload above, but a connection or query failure is returned as a single
    ''' option holding the error message instead of being thrown.
    ''' </summary>
    Public Function GetSelect(ByVal sSql As String, ByRef selectedItem As String, ByVal sConnectionString As String) As String
        Dim oRs As OleDbDataReader
        Dim oSB As New System.Text.StringBuilder
        Dim bMultipleValue As Boolean
        Dim Key As String
        Dim sValue As String
        Dim sSelected As String = ""

        Try
            oRs = GetDataReader(sSql, sConnectionString)
        Catch
            Return "<OPTION>" & HttpUtility.HtmlEncode(Err.Description)
        End Try
        bMultipleValue = oRs.FieldCount > 1
        While oRs.Read
            Key = oRs.GetValue(0) & ""
            If bMultipleValue Then
                sValue = oRs.GetValue(1) & ""
            Else
                sValue = Key
            End If
            If Trim(Key) = Trim(selectedItem) Then
                sSelected = " SELECTED "
            End If
            If Trim(selectedItem) = "" Then
                selectedItem = Key
            End If
            oSB.Append("<OPTION " & sSelected & " value=""" & HttpUtility.HtmlEncode(Key) & """>" & HttpUtility.HtmlEncode(sValue) & "</OPTION>" & vbCrLf)
            sSelected = ""
        End While
        oRs.Close()
        Return oSB.ToString
    End Function

    Public Function GetZeroIfEmpty(ByVal sValue As String) As Integer
        If Trim(sValue) <> "" Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Turns a date string into a SQL date expression. Blank input gives NULL, and a known
    ''' DateFormat is wrapped in a SQL Server CONVERT with the matching style code.
    ''' </summary>
    Public Function PadDate(ByVal sDate As String) As String
        If sDate = "" Then
            Return "NULL"
        End If

        Dim sDateFormat As String = _Application("DateFormat")

        If sDateFormat = "" Then Return "'" & PadQuotes(sDate) & "'"
        Dim sSafeDate As String = PadQuotes(sDate)
        Select Case sDateFormat
            Case "%Y.%m.%d" : Return "CONVERT(datetime,'" & sSafeDate & "',102)"
            Case "%d/%m/%Y" : Return "CONVERT(datetime,'" & sSafeDate & "',103)"
            Case "%d.%m.%Y" : Return "CONVERT(datetime,'" & sSafeDate & "',104)"
            Case "%d-%m-%Y" : Return "CONVERT(datetime,'" & sSafeDate & "',105)"
            Case "%m/%d/%Y" : Return "CONVERT(datetime,'" & sSafeDate & "',101)"
        End Select
        ' A DateFormat not listed above gives a plain quoted literal, the same as an empty format.
        Return "'" & sSafeDate & "'"
    End Function

    ''' <summary>
    ''' Writes the hashtable's entries, keyed by column name, into the first row the query returns.
    ''' If the query returns no rows, they go into a new row that is inserted.
    ''' </summary>
    Public Sub UpdateTable(ByVal sSql As String, ByRef oHashtable As Hashtable)
        Dim cn As New OleDbConnection(_Application("connectionString"))
        Dim da As New OleDbDataAdapter(sSql, cn)
        Dim oBldr As New OleDbCommandBuilder(da)
        Dim ds As New DataSet
        Dim oDr As DataRow
        Dim oReader As IDictionaryEnumerator

        cn.Open()
        Try
            ' AddWithKey loads the primary key, which the command builder needs to generate the
            ' UPDATE statement for an existing row.
            da.MissingSchemaAction = MissingSchemaAction.AddWithKey
            da.Fill(ds)

            With ds.Tables(0)
                If .Rows.Count = 0 Then
                    oDr = .NewRow
                Else
                    oDr = .Rows(0)
                End If

                oReader = oHashtable.GetEnumerator

                While oReader.MoveNext
                    oDr(oReader.Key) = oReader.Value
                End While

                If .Rows.Count = 0 Then
                    .Rows.Add(oDr)
                End If
            End With

            da.Update(ds.Tables(0))
        Finally
            cn.Close()
        End Try


    End Sub

    ''' <summary>
    ''' An explicit connection string gives an unopened connection, which Fill opens and closes on
    ''' its own. Otherwise the shared connection or a newly opened private one is used.
    ''' </summary>
    Public Function GetTable(ByVal sSql As String, Optional ByVal sConnectionString As String = "") As DataTable
        Dim da As OleDbDataAdapter
        Dim cn As OleDbConnection
        If sConnectionString <> "" Then
            cn = New OleDbConnection(sConnectionString)
        Else
            If _cn Is Nothing Then
                cn = New OleDbConnection(_Application("connectionString"))
                cn.Open()
            Else
                cn = _cn
            End If
        End If

        da = New OleDbDataAdapter(sSql, cn)

        Dim ds As New DataSet
        Try
            da.Fill(ds)
        Catch ex As Exception
            Throw New Exception(ex.Message & ", SQL: " & sSql)
        Finally
            ' Only a private connection is closed; a shared one stays open for its owner.
            If _cn Is Nothing Then
                cn.Close()
            End If
        End Try

        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Adds one item per row, using column 0 as the value and column 1 (or column 0 again) as the
    ''' text. Existing items are kept.
    ''' </summary>
    Public Sub SetSelect(ByVal oSelect As DropDownList, ByVal sSql As String)
        Dim bMultipleValue As Boolean
        Dim oDT As DataTable = GetTable(sSql)
        bMultipleValue = oDT.Columns.Count > 1
        Dim sText As String
        Dim sValue As String
        Dim i As Integer
        For i = 0 To oDT.Rows.Count - 1
            sValue = oDT.Rows(i)(0).ToString
            If bMultipleValue Then
                sText = oDT.Rows(i)(1).ToString
            Else
                sText = sValue
            End If
            oSelect.Items.Add(New ListItem(sText, sValue))
        Next
    End Sub

    Public Sub SetSelect(ByVal oSelect As ListBox, ByVal sSql As String, Optional ByVal sSelected As String = "")
        Dim bMultipleValue As Boolean
        Dim oDT As DataTable = GetTable(sSql)
        bMultipleValue = oDT.Columns.Count > 1
        Dim sText As String
        Dim sValue As String
        Dim i As Integer
        For i = 0 To oDT.Rows.Count - 1
            sValue = oDT.Rows(i)(0).ToString
            If bMultipleValue Then
                sText = oDT.Rows(i)(1).ToString
            Else
                sText = sValue
            End If
            oSelect.Items.Add(New ListItem(sText, sValue))
        Next
        ' A value with no matching item makes the assignment throw; that is ignored and the
        ' selection is left unchanged.
        If sSelected <> "" Then
            Try
                oSelect.SelectedValue = sSelected
            Catch ex As Exception
            End Try
        End If
    End Sub


    Private Function GetSchemaTable(ByVal connectionString As String) As DataTable
        Dim connection As New OleDbConnection(connectionString)
        connection.Open()
        ' Get the Tables.
        Dim userTables As System.Data.DataTable = connection.GetOleDbSchemaTable( _
          OleDbSchemaGuid.Tables, _
          New Object() {Nothing, Nothing, Nothing, "TABLE"})
        connection.Close()
        Return userTables
    End Function

    Public Function GetTablesSelect(ByVal sConnectionString As String, ByRef selectedItem As String) As String
        Dim oSchemaTable As DataTable
        Dim oSB As New System.Text.StringBuilder
        Dim sSchemaName As String
        Dim sTableName As String
        Dim sValue As String
        Dim sSelected As String = ""

        Try
            oSchemaTable = GetSchemaTable(sConnectionString)
        Catch
            Return "<OPTION>" & HttpUtility.HtmlEncode(Err.Description)
        End Try
        Dim i As Long
        For i = 0 To oSchemaTable.Rows.Count - 1
            sSchemaName = oSchemaTable.Rows(i)("TABLE_SCHEMA") & ""
            sTableName = oSchemaTable.Rows(i)("TABLE_NAME") & ""
            ' Tables in the dbo schema or with no schema are shown by bare name; others are shown
            ' as schema.table.
            If sSchemaName = "" Or sSchemaName = "dbo" Then
                sValue = sTableName
            Else
                sValue = sSchemaName & "." & sTableName
            End If
            If Trim(sValue) = Trim(selectedItem) Then
                sSelected = " SELECTED "
            End If
            If Trim(selectedItem) = "" Then
                selectedItem = sValue
            End If

            oSB.Append("<OPTION " & sSelected & " value=""" & HttpUtility.HtmlEncode(sValue) & """>" & HttpUtility.HtmlEncode(sValue) & "</OPTION>" & vbCrLf)
            sSelected = ""
        Next
        Return oSB.ToString
    End Function

    ''' <summary>
    ''' Finds the named column among the query's result columns, ignoring case and surrounding
    ''' spaces, and maps its .NET type to a one-letter code. An unknown column gives "" and so "N".
    ''' </summary>
    Public Function GetColumnDataType(ByVal sSql As String, ByVal sColumnName As String, ByVal sConnectionString As String) As String
        Dim oReader As OleDbDataReader
        oReader = GetDataReader(sSql, sConnectionString)
        Dim oRows As DataRowCollection
        oRows = oReader.GetSchemaTable.Rows
        Dim sResult As String
        Dim i As Integer
        Dim sColName As String
        sResult = ""
        For i = 0 To oRows.Count - 1
            sColName = oRows(i)("ColumnName")
            If LCase(Trim(sColumnName)) = LCase(Trim(sColName)) Then
                sResult = oRows(i)("DATATYPE").FullName
                Exit For
            End If
        Next
        oReader.Close()
        Return GetDataType(sResult)
    End Function

    ''' <summary>
    ''' Returns S for strings, D for dates, and N for every other type name, including "".
    ''' </summary>
    Public Function GetDataType(ByVal sType As String) As String
        Select Case sType
            Case "System.String"
                Return "S"
            Case "System.DateTime"
                Return "D"
        End Select
        Return "N"
    End Function

    ''' <summary>
    ''' Each entry must be "key,text" with at least one comma; "a,b,c" yields key a and text b, and
    ''' anything after is dropped.
    ''' </summary>
    Public Function GetSelect(ByVal oData As ArrayList, ByRef selectedItem As String) As String
        Dim oSB As New System.Text.StringBuilder
        Dim sKey As String
        Dim sValue As String
        Dim sSelected As String = ""
        Dim aryWords As String()
        Dim i As Integer
        Dim sData As String
        For i = 0 To oData.Count - 1
            sData = oData(i)
            aryWords = sData.Split(",")
            sKey = aryWords(0)
            sValue = aryWords(1)

            If Trim(sKey) = Trim(selectedItem) Then
                sSelected = " SELECTED "
            End If
            If Trim(selectedItem) = "" Then
                selectedItem = sKey
            End If
            ' Unlike the query-based overloads, key and text are written without HTML encoding.
            oSB.Append("<OPTION " & sSelected & " value=""" & sKey & """>" & sValue & "</OPTION>" & vbCrLf)
            sSelected = ""
        Next
        Return oSB.ToString
    End Function

    ''' <summary>
    ''' When a key repeats, the first row's value is kept and later ones are skipped.
    ''' </summary>
    Public Function GetHashtable(ByVal sSql As String) As Hashtable
        Dim oRs As OleDbDataReader
        Dim oHt As New Hashtable
        Dim bMultipleValue As Boolean
        Dim Key As String
        Dim sValue As String

        oRs = GetDataReader(sSql)
        bMultipleValue = oRs.FieldCount > 1
        While oRs.Read
            Key = oRs.GetValue(0) & ""
            If bMultipleValue Then
                sValue = oRs.GetValue(1) & ""
            Else
                sValue = Key
            End If
            If Not oHt.ContainsKey(Key) Then
                oHt.Add(Key, sValue)
            End If
        End While
        oRs.Close()
        Return oHt
    End Function

End Class
