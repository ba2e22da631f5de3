Imports System.Text
Imports System.Web
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

''' <summary>
''' Wraps ADO.NET data access over three providers (SqlClient, ODBC, OleDb), chosen by an integer
''' connection type. It also builds HTML OPTION lists and XML fragments from query results or schema
''' metadata, and quotes identifiers and literals according to a database name such as "JET", "ORA",
''' "DB2", "MySql" or one starting with "SQL". Instance fields set before a call change how later
''' calls behave: bKeyInfo, sCommandTimeout, bShowViews and bShowViewsOnly.
''' </summary>
Public Class DbManager

    ''' <summary>
    ''' Supplies the "connectionString" and "CommandTimeout" entries read by the overloads that take
    ''' no connection string and by GetCommandTimeout.
    ''' </summary>
    Private _Application As System.Web.HttpApplicationState = Nothing
    Private sNodeDelimiter As String = "~/"
    ''' <summary>
    ''' These three fields hold a connection only while bKeyInfo is on. A KeyInfo reader is not
    ''' opened with CloseConnection, so the connection must stay reachable until CloseConnection
    ''' closes it.
    ''' </summary>
    Dim _OleDbConnection As OleDbConnection
    Dim _OdbcConnection As Odbc.OdbcConnection
    Dim _SqlConnection As SqlClient.SqlConnection
    ''' <summary>
    ''' Command timeout in seconds, as text. When non-empty it takes precedence over the
    ''' application's "CommandTimeout" entry.
    ''' </summary>
    Public sCommandTimeout As String = ""
    ''' <summary>
    ''' Read by GetSchemaTable and GetAdoSchemaTable. bShowViewsOnly is checked first, so when it is
    ''' True views are listed whatever bShowViews says.
    ''' </summary>
    Public bShowViews As Boolean = True
    Public bShowViewsOnly As Boolean = False
    ''' <summary>
    ''' When True, the provider readers use CommandBehavior.KeyInfo so schema rows carry key
    ''' information. The open connection is parked in a field for CloseConnection instead of closing
    ''' with the reader.
    ''' </summary>
    Public bKeyInfo As Boolean = False
    ''' <summary>
    ''' Output of the four-argument GetSelect: True only if some row's value matched the requested
    ''' selection.
    ''' </summary>
    Public bValueSelected As Boolean = False

    ''' <summary>
    ''' Passing Nothing falls back to the application state of the current HTTP request, so that
    ''' path needs a live HttpContext.
    ''' </summary>
    Sub New(ByRef oApp As System.Web.HttpApplicationState)

        If oApp Is Nothing Then
            _Application = HttpContext.Current.Application
        Else
            _Application = oApp
        End If

    End Sub

    ''' <summary>
    ''' Opens an OleDb reader on the application's connection string. The reader owns the connection
    ''' (CloseConnection), so the caller must close the reader to release it.
    ''' </summary>
    Function GetDataReader(ByVal sSql As String) As OleDbDataReader
        Dim oConn As New OleDbConnection(CStr(_Application("connectionString")))
        Dim oCmd As New OleDbCommand(sSql, oConn)

        Dim oDataReader As OleDbDataReader

        ' Open sits outside the Try, so a failure to connect propagates as the original exception
        ' without the SQL text.
        oConn.Open()

        Try
            oDataReader = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            ' The reader was never created, so nothing else would close this connection before the
            ' wrapped exception is thrown.
            oConn.Close()
            Throw New Exception(ex.Message & "; SQL: " & sSql)
        End Try

        Return oDataReader

    End Function

    ''' <summary>
    ''' Opens an OleDb reader on an explicit connection string, applying the resolved command
    ''' timeout. Error text is HTML-encoded with line breaks turned into &lt;br&gt;, so the message
    ''' can be written straight into a page.
    ''' </summary>
    Function GetOleDbDataReader(ByVal sSql As String, ByVal sConnection As String) As OleDbDataReader
        Dim oConn As New OleDbConnection(sConnection)
        Dim oCmd As New OleDbCommand(sSql, oConn)

        Dim oDataReader As OleDbDataReader

        oConn.Open()
        Try
            oCmd.CommandTimeout = GetCommandTimeout()
            ' With KeyInfo the reader does not own the connection. It is stored in
            ' _OleDbConnection so CloseConnection, called by GetDataRowCollection, can close it
            ' after the reader is done.
            If bKeyInfo Then
                _OleDbConnection = oConn
                oDataReader = oCmd.ExecuteReader(CommandBehavior.KeyInfo)
            Else
                oDataReader = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
            End If
        Catch ex As Exception
            oConn.Close()
            Throw New Exception(HttpUtility.HtmlEncode(ex.Message) & "<br><br>SQL: " & Replace(HttpUtility.HtmlEncode(sSql), vbCrLf, "<br>"))
        End Try

        Return oDataReader

    End Function

    ''' <summary>
    ''' ODBC counterpart of GetOleDbDataReader: same timeout, KeyInfo handling and HTML-formatted
    ''' error text, with the kept connection stored in _OdbcConnection.
    ''' </summary>
    Function GetOdbcDataReader(ByVal sSql As String, ByVal sConnection As String) As Odbc.OdbcDataReader
        Dim oConn As New Odbc.OdbcConnection(sConnection)
        Dim oCmd As New Odbc.OdbcCommand(sSql, oConn)

        Dim oDataReader As Odbc.OdbcDataReader

        oConn.Open()
        Try
            oCmd.CommandTimeout = GetCommandTimeout()
            If bKeyInfo Then
                _OdbcConnection = oConn
                oDataReader = oCmd.ExecuteReader(CommandBehavior.KeyInfo)
            Else
                oDataReader = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
            End If
        Catch ex As Exception
            oConn.Close()
            Throw New Exception(HttpUtility.HtmlEncode(ex.Message) & "<br><br>SQL: " & Replace(HttpUtility.HtmlEncode(sSql), vbCrLf, "<br>"))
        End Try

        Return oDataReader

    End Function

    ''' <summary>
    ''' SqlClient counterpart of GetOleDbDataReader, with the kept connection stored in
    ''' _SqlConnection under KeyInfo.
    ''' </summary>
    Function GetSqlDataReader(ByVal sSql As String, ByVal sConnection As String) As SqlDataReader
        Dim oConn As New SqlConnection(sConnection)
        Dim oCmd As New SqlCommand(sSql, oConn)
        Dim oDataReader As SqlDataReader

        oConn.Open()
        Try
            oCmd.CommandTimeout = GetCommandTimeout()
            If bKeyInfo Then
                _SqlConnection = oConn
                oDataReader = oCmd.ExecuteReader(CommandBehavior.KeyInfo)
            Else
                oDataReader = oCmd.ExecuteReader(CommandBehavior.CloseConnection)
            End If
        Catch ex As Exception
            oConn.Close()
            Throw New Exception(HttpUtility.HtmlEncode(ex.Message) & "<br><br>SQL: " & Replace(HttpUtility.HtmlEncode(sSql), vbCrLf, "<br>"))
        End Try

        Return oDataReader

    End Function

    ''' <summary>
    ''' Returns the provider-specific reader as Object, so callers must cast or use late binding.
    ''' Only types 3 (SQL) and 4 (ODBC) pick those providers; every other value, including 1 and
    ''' unknown numbers, goes to OleDb.
    ''' </summary>
    Function GetCommonDataReader(ByVal sSql As String, ByVal sConnection As String, ByVal iConnectionType As Integer) As Object
        Dim sProvider As String

        sProvider = GetProvider(iConnectionType)

        If sProvider = "SQL" Then
            Return GetSqlDataReader(sSql, sConnection)
        ElseIf sProvider = "ODBC" Then
            Return GetOdbcDataReader(sSql, sConnection)
        Else
            Return GetOleDbDataReader(sSql, sConnection)
        End If

    End Function

    ''' <summary>
    ''' Resolves the timeout in order: the sCommandTimeout field, then the application's
    ''' "CommandTimeout" entry, then 30. For example, an empty field with an application value "120"
    ''' gives 120; a value "abc" fails conversion and leaves 30.
    ''' </summary>
    Private Function GetCommandTimeout() As Integer
        Dim iSqlCommandTimeout As Integer = 30
        Dim sTempCommandTimeout As String = ""
        Dim oEx As Exception

        If sCommandTimeout <> "" Then
            sTempCommandTimeout = sCommandTimeout
        Else
            If Not _Application Is Nothing Then
                ' Concatenating "" turns a missing application entry (Nothing) into an empty
                ' string, so the default is kept.
                sTempCommandTimeout = CStr(_Application("CommandTimeout") & "")
            End If
        End If

        ' Conversion errors are swallowed on purpose so that a malformed setting falls back to 30
        ' instead of failing the query.
        Try
            If sTempCommandTimeout <> "" Then
                iSqlCommandTimeout = Convert.ToInt32(sTempCommandTimeout)
            End If
        Catch oEx
        End Try

        Return iSqlCommandTimeout

    End Function

    ''' <summary>
    ''' Returns the first column of the first row as text on the application's OleDb connection. No
    ''' row, Nothing and DBNull all become "" through the concatenation with "".
    ''' </summary>
    Function GetSingleSqlValue(ByVal sSql As String) As String
        Dim oConn As New OleDb.OleDbConnection(CStr(_Application("connectionString")))
        Dim oCmd As New OleDb.OleDbCommand(sSql, oConn)
        Dim sValue As String

        oConn.Open()

        Try
            sValue = CStr(oCmd.ExecuteScalar & "")
        Catch ex As Exception
            oConn.Close()
            Throw New Exception(ex.Message & "; SQL: " & sSql)
        End Try

        ' Reached only when ExecuteScalar succeeded, because the Catch path closes the connection
        ' and rethrows.
        oConn.Close()

        Return sValue

    End Function

    ''' <summary>
    ''' Maps 1 to "OLEDB", 3 to "SQL" and 4 to "ODBC"; anything else gives "". Callers test only for
    ''' "SQL" and "ODBC", so "OLEDB" and "" behave the same.
    ''' </summary>
    Private Function GetProvider(ByVal iConnectionType As Integer) As String
        Select Case iConnectionType
            Case 1
                Return "OLEDB"
            Case 3
                Return "SQL"
            Case 4
                Return "ODBC"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Provider-aware scalar query that returns "" for no row or a null value. Each branch closes
    ''' its connection in Finally. The outer Catch wraps both open and execute failures with the SQL
    ''' text appended.
    ''' </summary>
    Function GetSingleSqlValue(ByVal sSql As String, ByVal sConnectionString As String, ByVal iConnectionType As Integer) As String
        Dim sValue As String
        Dim sProvider As String

        Try
            sProvider = GetProvider(iConnectionType)

            If sProvider = "SQL" Then
                Dim oConn As New SqlClient.SqlConnection(sConnectionString)
                Dim oCmd As New SqlClient.SqlCommand(sSql, oConn)

                oConn.Open()
                Try
                    sValue = CStr(oCmd.ExecuteScalar & "")
                Finally
                    oConn.Close()
                End Try

            ElseIf sProvider = "ODBC" Then
                Dim oConn As New Odbc.OdbcConnection(sConnectionString)
                Dim oCmd As New Odbc.OdbcCommand(sSql, oConn)

                oConn.Open()
                Try
                    sValue = CStr(oCmd.ExecuteScalar & "")
                Finally
                    oConn.Close()
                End Try
            Else
                Dim oConn As New OleDb.OleDbConnection(sConnectionString)
                Dim oCmd As New OleDb.OleDbCommand(sSql, oConn)

                oConn.Open()
                Try
                    sValue = CStr(oCmd.ExecuteScalar & "")
                Finally
                    oConn.Close()
                End Try
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message & "; SQL: " & sSql)
        End Try

        Return sValue

    End Function

    ''' <summary>
    ''' Runs a non-query on the application's OleDb connection and throws a wrapped exception,
    ''' including the SQL, on failure. Open failures propagate unwrapped.
    ''' </summary>
    Sub ExecuteCommand(ByVal sSql As String)
        Dim oConn As New OleDb.OleDbConnection(CStr(_Application("connectionString")))
        Dim oCmd As New OleDb.OleDbCommand(sSql, oConn)

        oConn.Open()
        Try
            oCmd.ExecuteNonQuery()
        Catch ex As Exception
            oConn.Close()
            Throw New Exception(ex.Message & "; SQL: " & sSql)
        End Try
        oConn.Close()
    End Sub

    ''' <summary>
    ''' Provider-aware non-query that reports failure through the return value: "" means success,
    ''' otherwise the provider's message. Only execution errors are caught; a failure in Open still
    ''' throws.
    ''' </summary>
    Function ExecuteCommand(ByVal sSql As String, ByVal iConnectionType As Integer, ByVal sConnectionString As String) As String
        Dim sError As String = ""
        Dim sProvider As String

        sProvider = GetProvider(iConnectionType)

        If sProvider = "SQL" Then
            Dim oConn As New SqlClient.SqlConnection(sConnectionString)
            Dim oCmd As New SqlClient.SqlCommand(sSql, oConn)

            oConn.Open()
            Try
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                sError = ex.Message
            End Try
            oConn.Close()
        ElseIf sProvider = "ODBC" Then
            Dim oConn As New Odbc.OdbcConnection(sConnectionString)
            Dim oCmd As New Odbc.OdbcCommand(sSql, oConn)

            oConn.Open()
            Try
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                sError = ex.Message
            End Try
            oConn.Close()
        Else
            Dim oConn As New OleDb.OleDbConnection(sConnectionString)
            Dim oCmd As New OleDb.OleDbCommand(sSql, oConn)

            oConn.Open()
            Try
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                sError = ex.Message
            End Try
            oConn.Close()
        End If

        Return sError
    End Function

    ''' <summary>
    ''' Runs two statements in order on one open connection with no transaction. If the first fails,
    ''' the second is skipped. If the second fails, the first one's effect remains. Returns "" or
    ''' the message of the failing statement.
    ''' </summary>
    Function Execute2Commands(ByVal sSql1 As String, ByVal sSql2 As String, ByVal iConnectionType As Integer, ByVal sConnectionString As String) As String
        Dim sError As String = ""
        Dim sProvider As String

        sProvider = GetProvider(iConnectionType)

        If sProvider = "SQL" Then
            Dim oConn As New SqlClient.SqlConnection(sConnectionString)
            Dim oCmd As New SqlClient.SqlCommand(sSql1, oConn)

            oConn.Open()
            Try
                oCmd.ExecuteNonQuery()
                oCmd = New SqlClient.SqlCommand(sSql2, oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                sError = ex.Message
            End Try
            oConn.Close()
        ElseIf sProvider = "ODBC" Then
            Dim oConn As New Odbc.OdbcConnection(sConnectionString)
            Dim oCmd As New Odbc.OdbcCommand(sSql1, oConn)

            oConn.Open()
            Try
                oCmd.ExecuteNonQuery()
                oCmd = New Odbc.OdbcCommand(sSql2, oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                sError = ex.Message
            End Try
            oConn.Close()
        Else
            Dim oConn As New OleDb.OleDbConnection(sConnectionString)
            Dim oCmd As New OleDb.OleDbCommand(sSql1, oConn)

            oConn.Open()
            Try
                oCmd.ExecuteNonQuery()
                oCmd = New OleDb.OleDbCommand(sSql2, oConn)
                oCmd.ExecuteNonQuery()
            Catch ex As Exception
                sError = ex.Message
            End Try
            oConn.Close()
        End If

        Return sError
    End Function

    ''' <summary>
    ''' Builds HTML OPTION elements from the application database. Column 0 is the option value and
    ''' column 1 the display text; with one column the value is shown. When selectedItem is blank it
    ''' receives the first row's value, but that row is marked SELECTED only if its own value is
    ''' blank.
    ''' </summary>
    Public Function GetSelect(ByVal sSql As String, ByRef selectedItem As String) As String
        Dim bIsSecondFieldAvailable As Boolean
        Dim oDataReader As OleDbDataReader = GetDataReader(sSql)
        Dim oSb As New StringBuilder
        Dim sValue1 As String
        Dim sSelected As String = ""
        Dim sValue2 As String

        ' FieldCount is fixed for the result, so it is checked once rather than per row.
        bIsSecondFieldAvailable = (oDataReader.FieldCount > 1)

        While oDataReader.Read
            sValue1 = CStr(oDataReader.GetValue(0) & "")
            If bIsSecondFieldAvailable Then
                sValue2 = CStr(oDataReader.GetValue(1) & "")
            Else
                sValue2 = sValue1
            End If
            ' The comparison trims both sides and is exact otherwise. Several rows with the same
            ' value would each be marked SELECTED.
            If Trim(sValue1) = Trim(selectedItem) Then
                sSelected = " SELECTED "
            End If
            If Trim(selectedItem) = "" Then
                selectedItem = sValue1
            End If
            oSb.Append("<OPTION " & sSelected & " value=""" & HttpUtility.HtmlEncode(sValue1) & """>" & HttpUtility.HtmlEncode(sValue2) & "</OPTION>" & vbCrLf)
            ' Reset so that only rows that matched carry the attribute.
            sSelected = ""
        End While

        oDataReader.Close()

        Return oSb.ToString

    End Function

    ''' <summary>
    ''' Variant over a chosen connection and provider that reads through GenericDataReader. Unlike
    ''' the one-argument form, selectedItem is replaced only after the loop and only when nothing
    ''' matched. For example, rows A and B with selectedItem "C" yield no SELECTED attribute,
    ''' selectedItem becomes "A", and bValueSelected stays False; an empty result sets selectedItem
    ''' to "".
    ''' </summary>
    Public Function GetSelect(ByVal sSql As String, ByRef selectedItem As String, ByVal sReportConnection As String, ByVal iConnectionType As Integer) As String
        Dim bIsSecondFieldAvailable As Boolean
        Dim oDataReader As New GenericDataReader(_Application)
        Dim oSb As New StringBuilder
        Dim sValue1 As String = ""
        Dim sSelected As String = ""
        Dim sValue2 As String = ""
        Dim iRowCtr As Integer = 0
        Dim sFirstItem As String = ""

        ' Cleared on each call so the flag reflects only this list.
        bValueSelected = False
        oDataReader.SetCommonDataReader(sSql, sReportConnection, iConnectionType)
        bIsSecondFieldAvailable = (oDataReader.FieldCount > 1)

        While oDataReader.Read
            iRowCtr = iRowCtr + 1
            sValue1 = CStr(oDataReader.GetValue(0) & "")
            ' The first value is remembered as the fallback selection applied after the loop.
            If iRowCtr = 1 Then
                sFirstItem = sValue1
            End If
            If bIsSecondFieldAvailable Then
                sValue2 = CStr(oDataReader.GetValue(1) & "")
            Else
                sValue2 = sValue1
            End If
            If Trim(sValue1) = Trim(selectedItem) Then
                sSelected = " SELECTED "
                bValueSelected = True
            End If
            oSb.Append("<OPTION " & sSelected & " value=""" & HttpUtility.HtmlEncode(sValue1) & """>" & HttpUtility.HtmlEncode(sValue2) & "</OPTION>" & vbCrLf)
            sSelected = ""
        End While

        If Not bValueSelected Then
            selectedItem = sFirstItem
        End If

        oDataReader.Close()

        Return oSb.ToString

    End Function

    ''' <summary>
    ''' Emits each row as an OPTION element with value and text children. The children are wrapped
    ''' in CDATA instead of being HTML-encoded, and no selection state is produced.
    ''' </summary>
    Public Function GetSelectXml(ByVal sSql As String, ByVal sReportConnection As String, ByVal iConnectionType As Integer) As String
        Dim bIsSecondFieldAvailable As Boolean
        Dim oDataReader As New GenericDataReader(_Application)
        Dim oSb As New StringBuilder
        Dim sValue1 As String
        Dim sValue2 As String

        oDataReader.SetCommonDataReader(sSql, sReportConnection, iConnectionType)
        bIsSecondFieldAvailable = (oDataReader.FieldCount > 1)

        While oDataReader.Read
            sValue1 = CStr(oDataReader.GetValue(0) & "")
            If bIsSecondFieldAvailable Then
                sValue2 = CStr(oDataReader.GetValue(1) & "")
            Else
                sValue2 = sValue1
            End If
            oSb.Append("<OPTION>" & EncloseTagT("value", sValue1) & EncloseTagT("text", sValue2) & "</OPTION>" & vbCrLf)
        End While

        oDataReader.Close()

        Return oSb.ToString

    End Function

    ''' <summary>
    ''' Wraps the value in a CDATA section inside the named element and adds a line break, so markup
    ''' characters in the value need no escaping.
    ''' </summary>
    Private Function EncloseTagT(ByVal sTag As String, ByVal sValue As String) As String
        Return "<" & sTag & "><![CDATA[" & sValue & "]]></" & sTag & ">" & vbCrLf
    End Function

    ''' <summary>
    ''' Returns the reader's schema rows, one per result column with entries such as ColumnName and
    ''' DataType, rather than data rows. The rows belong to the schema DataTable, so they stay
    ''' usable after the reader is closed.
    ''' </summary>
    Function GetDataRowCollection(ByVal sSql As String, ByVal sConnectionString As String, ByVal iConnectionType As Integer) As DataRowCollection
        Dim oRows As DataRowCollection
        Dim sProvider As String
        Dim oDataReader1 As SqlDataReader
        Dim oDataReader2 As Odbc.OdbcDataReader
        Dim oDataReader3 As OleDbDataReader

        sProvider = GetProvider(iConnectionType)
        If sProvider = "SQL" Then
            oDataReader1 = GetSqlDataReader(sSql, sConnectionString)
            oRows = oDataReader1.GetSchemaTable.Rows
            oDataReader1.Close()
        ElseIf sProvider = "ODBC" Then
            oDataReader2 = GetOdbcDataReader(sSql, sConnectionString)
            oRows = oDataReader2.GetSchemaTable.Rows
            oDataReader2.Close()
        Else
            oDataReader3 = GetOleDbDataReader(sSql, sConnectionString)
            oRows = oDataReader3.GetSchemaTable.Rows
            oDataReader3.Close()
        End If
        ' Needed for the KeyInfo path, where closing the reader leaves the parked connection open.
        ' With bKeyInfo off it does nothing.
        CloseConnection()
        Return oRows
    End Function

    ''' <summary>
    ''' Closes and clears whichever parked connections are set. It acts only when bKeyInfo is on,
    ''' because otherwise the readers already closed their own connections.
    ''' </summary>
    Private Sub CloseConnection()
        If Not bKeyInfo Then
            Exit Sub
        End If

        If Not _OleDbConnection Is Nothing Then
            _OleDbConnection.Close()
            _OleDbConnection = Nothing
        End If
        If Not _OdbcConnection Is Nothing Then
            _OdbcConnection.Close()
            _OdbcConnection = Nothing
        End If
        If Not _SqlConnection Is Nothing Then
            _SqlConnection.Close()
            _SqlConnection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Turns a comma-separated list into a set of exact, case-sensitive keys. Entries are not
    ''' trimmed, so "a, b" yields "a" and " b". An empty string gives an empty set.
    ''' </summary>
    Private Function GetHashtableFromList(ByVal sList As String) As Hashtable
        Dim i As Integer
        Dim slValues() As String
        Dim oHt As New Hashtable

        If sList = "" Then
            Return oHt
        End If

        slValues = sList.Split(","c)
        For i = 0 To slValues.Length - 1
            ' The check is needed because Hashtable.Add throws on a repeated key, as with "a,a".
            If Not oHt.ContainsKey(slValues(i)) Then
                oHt.Add(slValues(i), True)
            End If
        Next

        Return oHt
    End Function

    ''' <summary>
    ''' Lists the columns a query returns as OPTION elements sorted by name and coloured by data
    ''' type, leaving out names in sExcludedColumnNames. As in GetSelect, a blank selectedItem
    ''' receives the first unexcluded column name in schema order.
    ''' </summary>
    Function GetSelectFromColumns(ByVal sSql As String, ByRef selectedItem As String, ByVal sConnectionString As String, ByVal sExcludedColumnNames As String, ByVal iConnectionType As Integer) As String
        Dim i As Integer
        Dim sSelected As String = ""
        Dim sValue As String
        Dim sOption As String
        Dim oRows As DataRowCollection
        Dim sColumnName As String
        Dim sTypeName As String
        Dim oEntry As DictionaryEntry
        Dim sColor As String
        Dim oHt As Hashtable
        Dim oSorted As SortedList
        Dim oSb As StringBuilder

        oHt = GetHashtableFromList(sExcludedColumnNames)
        ' Makes the query return no rows while keeping its columns. For example, "SELECT a FROM t
        ' WHERE x=1" becomes "SELECT a FROM t WHERE 1=0 AND x=1", and "SELECT a FROM t GROUP BY a"
        ' becomes "... WHERE 1=0 GROUP BY a". Replace uses text comparison and rewrites every
        ' occurrence, not only the first.
        If InStr(1, UCase(sSql), "WHERE ") <> 0 Then
            sSql = Replace(sSql, "WHERE ", "WHERE 1=0 AND ", , , CompareMethod.Text)
        ElseIf InStr(1, UCase(sSql), "GROUP BY") <> 0 Then
            sSql = Replace(sSql, "GROUP BY", "WHERE 1=0 GROUP BY", , , CompareMethod.Text)
        Else
            sSql = sSql & " WHERE 1=0"
        End If

        Try
            oRows = GetDataRowCollection(sSql, sConnectionString, iConnectionType)
        Catch oEx As Exception
            ' On failure the list is a single unclosed OPTION carrying the HTML-encoded error
            ' description.
            Return "<OPTION>" & HttpUtility.HtmlEncode(Err.Description)
        End Try

        oSorted = New SortedList
        For i = 0 To oRows.Count - 1
            sColumnName = CStr(oRows(i)("ColumnName"))
            ' The schema's DATATYPE entry holds a .NET Type. Its full name becomes a letter code
            ' through GetDataType, and the code becomes a colour through GetDataTypeColor.
            sTypeName = GetDataType(CStr(oRows(i)("DATATYPE").FullName))
            sColor = GetDataTypeColor(sTypeName)
            If Not oHt.ContainsKey(sColumnName) Then
                If sColor <> "" Then
                    sOption = "style='color:" & sColor & "' "
                Else
                    sOption = ""
                End If
                If Trim(sColumnName) = Trim(selectedItem) Then
                    sSelected = " SELECTED "
                End If
                If Trim(selectedItem) = "" Then
                    selectedItem = sColumnName
                End If
                sValue = "<OPTION " & sOption & sSelected & "value=""" & HttpUtility.HtmlEncode(sColumnName) & """>" & HttpUtility.HtmlEncode(sColumnName) & "</OPTION>" & vbCrLf
                ' Keyed by column name, so a query returning two columns with the same name makes
                ' SortedList.Add throw.
                oSorted.Add(sColumnName, sValue)
                sSelected = ""
            End If

        Next

        oSb = New StringBuilder
        ' Entries come out in the SortedList's key order, which gives the alphabetical list
        ' regardless of column position.
        For Each oEntry In oSorted
            oSb.Append(oEntry.Value)
        Next

        Return oSb.ToString

    End Function

    ''' <summary>
    ''' Joins column 0 of every row with commas, without quoting. No rows gives "". While the list
    ''' is still empty, a value is added without a leading comma, so values "" and "x" produce "x".
    ''' </summary>
    Function GetCommaDelimitedList(ByVal sSql As String) As String
        Dim oDataReader As OleDbDataReader = GetDataReader(sSql)
        Dim sList As String = ""

        While oDataReader.Read
            If sList = "" Then
                sList += oDataReader.GetValue(0) & ""
            Else
                sList += "," & oDataReader.GetValue(0)
            End If
        End While

        oDataReader.Close()

        Return sList

    End Function

    ''' <summary>
    ''' Returns 1 for any text with a non-blank character and 0 for blank or whitespace-only text.
    ''' </summary>
    Function GetZeroIfEmpty(ByVal sValue As String) As Integer
        If Trim(sValue) <> "" Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Produces a SQL date literal: the text wrapped in single quotes when IsDate accepts it
    ''' (culture-dependent), otherwise the keyword NULL.
    ''' </summary>
    Function PadDate(ByVal sValue As String) As String
        If Trim(sValue) = "" Or Not IsDate(sValue) Then
            Return "NULL"
        Else
            Return "'" & sValue & "'"
        End If
    End Function

    Function GetTable(ByVal sSql As String) As Data.DataTable
        Return GetTable(sSql, CStr(_Application("connectionString")))
    End Function

    ''' <summary>
    ''' Fill opens and closes the connection itself. Tables(0) assumes the statement returned a
    ''' result set, since this overload has no empty-DataSet check.
    ''' </summary>
    Function GetTable(ByVal sSql As String, ByVal sConnectionString As String) As Data.DataTable
        Dim oConn As New OleDb.OleDbConnection(sConnectionString)
        Dim oAdapter As New OleDb.OleDbDataAdapter(sSql, oConn)
        Dim oDs As New Data.DataSet

        oAdapter.Fill(oDs)
        oConn.Close()

        Return oDs.Tables(0)

    End Function

    ''' <summary>
    ''' Returns Nothing instead of throwing when the statement produced no result set.
    ''' </summary>
    Function GetTable(ByVal sSql As String, ByVal sConnectionString As String, ByVal iConnectionType As Integer) As Data.DataTable
        Dim oDs As Data.DataSet

        oDs = GetDataSet(sSql, sConnectionString, iConnectionType)

        If oDs.Tables.Count = 0 Then
            Return Nothing
        End If

        Return oDs.Tables(0)

    End Function

    ''' <summary>
    ''' Fills a DataSet through the chosen provider. Each result set becomes one table, and any
    ''' failure is rethrown with ", SQL: " and the statement appended.
    ''' </summary>
    Function GetDataSet(ByVal sSql As String, ByVal sConnectionString As String, ByVal iConnectionType As Integer) As Data.DataSet
        Dim oDs As New Data.DataSet
        Dim sProvider As String
        Dim oConn1 As SqlClient.SqlConnection
        Dim oAdapter1 As SqlClient.SqlDataAdapter
        Dim oConn2 As Odbc.OdbcConnection
        Dim oAdapter2 As Odbc.OdbcDataAdapter
        Dim oConn3 As OleDb.OleDbConnection
        Dim oAdapter3 As OleDb.OleDbDataAdapter

        Try
            sProvider = GetProvider(iConnectionType)
            If sProvider = "SQL" Then
                oConn1 = New SqlClient.SqlConnection(sConnectionString)
                oAdapter1 = New SqlClient.SqlDataAdapter(sSql, oConn1)
                oAdapter1.Fill(oDs)
                oConn1.Close()
            ElseIf sProvider = "ODBC" Then
                oConn2 = New Odbc.OdbcConnection(sConnectionString)
                oAdapter2 = New Odbc.OdbcDataAdapter(sSql, oConn2)
                oAdapter2.Fill(oDs)
                oConn2.Close()
            Else
                oConn3 = New OleDb.OleDbConnection(sConnectionString)
                oAdapter3 = New OleDb.OleDbDataAdapter(sSql, oConn3)
                oAdapter3.Fill(oDs)
                oConn3.Close()
            End If
        Catch oEx As Exception
            Throw New Exception(oEx.Message & ", SQL: " & sSql)
        End Try

        Return oDs

    End Function

    ''' <summary>
    ''' Returns iOrderNumber - 1 copies of the "~/" delimiter. For example, 3 gives "~/~/", while 1,
    ''' 0 and negative numbers give "".
    ''' </summary>
    Function PadNodeDelimiter(ByVal iOrderNumber As Integer) As String
        Dim i As Integer
        Dim sValue As String = ""

        If iOrderNumber < 2 Then
            Return ""
        Else
            For i = 1 To iOrderNumber - 1
                sValue = sValue & sNodeDelimiter
            Next
            Return sValue
        End If

    End Function

    ''' <summary>
    ''' Lists tables through a late-bound COM ADO connection, so the ADODB COM component must be
    ''' registered. The OpenSchema rowset must carry the TABLE_NAME, TABLE_SCHEMA and TABLE_TYPE
    ''' fields read below. The result holds only name and schema columns.
    ''' </summary>
    Private Function GetAdoSchemaTable(ByVal connectionString As String) As DataTable
        Dim oAdoCon As Object = CreateObject("ADODB.Connection")
        Dim tableSchema As Object
        Dim oRow1 As DataRow
        Dim oRow2 As DataRow
        Dim oTable As New DataTable
        Dim sTableName As String
        Dim sTableSchema As String
        Dim sTableType As String

        oTable.Columns.Add("TABLE_NAME")
        oTable.Columns.Add("TABLE_SCHEMA")

        oAdoCon.Open(connectionString)

        tableSchema = oAdoCon.OpenSchema(20)

        ' Type filtering uses exact, case-sensitive matches. Views-only keeps "VIEW" rows;
        ' otherwise "TABLE" rows are always kept and "VIEW" rows only when bShowViews is on. Any
        ' other type string is dropped.
        Do While Not tableSchema.EOF
            sTableName = tableSchema("TABLE_NAME").value & ""
            sTableSchema = tableSchema("TABLE_SCHEMA").value & ""
            sTableType = tableSchema("TABLE_TYPE").value & ""

            If bShowViewsOnly Then
                If sTableType = "VIEW" Then
                    oRow1 = oTable.NewRow
                    oRow1("TABLE_NAME") = sTableName
                    oRow1("TABLE_SCHEMA") = sTableSchema
                    oTable.Rows.Add(oRow1)
                End If
            ElseIf sTableType = "TABLE" Or (sTableType = "VIEW" And bShowViews) Then
                oRow2 = oTable.NewRow
                oRow2("TABLE_NAME") = sTableName
                oRow2("TABLE_SCHEMA") = sTableSchema
                oTable.Rows.Add(oRow2)
            End If

            tableSchema.MoveNext()
        Loop

        oAdoCon.Close()

        Return oTable

    End Function

    ''' <summary>
    ''' Returns one row per table or view for the chosen provider, with at least TABLE_NAME and
    ''' TABLE_SCHEMA columns, which the three select/XML builders read. SQL queries
    ''' INFORMATION_SCHEMA, ODBC goes through ADO, and OleDb uses provider schema rowsets with
    ''' TABLE_TYPE as the fourth restriction.
    ''' </summary>
    Function GetSchemaTable(ByVal connectionString As String, ByVal iConnectionType As Integer, Optional ByVal sDbName As String = "") As DataTable
        Dim oTable As DataTable
        Dim sProvider As String

        sProvider = GetProvider(iConnectionType)
        If sProvider = "SQL" Then
            Dim oCon As New SqlConnection(connectionString)
            Dim oAdapter As SqlDataAdapter
            Dim sSql As String

            ' Ordering by TABLE_TYPE places 'BASE TABLE' rows before 'VIEW' rows.
            If bShowViewsOnly Then
                sSql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'VIEW' ORDER BY TABLE_TYPE"
            ElseIf bShowViews Then
                sSql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE in ('BASE TABLE','VIEW') ORDER BY TABLE_TYPE"
            Else
                sSql = "SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE' ORDER BY TABLE_TYPE"
            End If
            oAdapter = New SqlDataAdapter(sSql, oCon)
            oTable = New DataTable

            oAdapter.Fill(oTable)
            oCon.Close()
        ElseIf sProvider = "ODBC" Then
            oTable = GetAdoSchemaTable(connectionString)
        Else
            Dim oConn As New OleDbConnection(connectionString)

            oConn.Open()
            If bShowViewsOnly Then
                ' Only a "JET" database name switches to the Views rowset. The callers shown omit
                ' sDbName, so they take the Tables rowset path.
                If sDbName = "JET" Then
                    oTable = oConn.GetOleDbSchemaTable(OleDbSchemaGuid.Views, Nothing)
                Else
                    oTable = oConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "VIEW"})
                End If
            ElseIf bShowViews Then
                oTable = oConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, Nothing})

                Dim l As Long
                Dim sType As String
                ' Unfiltered rows are fetched and anything other than "TABLE" or "VIEW" is marked
                ' deleted. AcceptChanges then removes the marked rows, so callers never see other
                ' table types.
                For l = 0 To oTable.Rows.Count - 1
                    sType = CStr(oTable.Rows(l)("TABLE_TYPE") & "")
                    If sType <> "TABLE" And sType <> "VIEW" Then
                        oTable.Rows(l).Delete()
                    End If
                Next
                oTable.AcceptChanges()
            Else
                oTable = oConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
            End If
            oConn.Close()
        End If

        Return oTable

    End Function

    ''' <summary>
    ''' Builds sorted OPTION elements for tables. The value is schema-qualified unless the schema is
    ''' empty or "dbo", then quoted by PadColumnName. For example, schema "sales", table "Order
    ''' Items" and database "SQL" give the value "sales.[Order Items]" and the text "sales.Order
    ''' Items", or "Order Items" when sSchemaName is set.
    ''' </summary>
    Function GetTablesSelect(ByVal sConnectionString As String, ByRef selectedItem As String, ByVal sDbName As String, ByVal iConnectionType As Integer, ByVal sSchemaName As String, Optional ByVal sExcludedNames As String = "") As String
        Dim l As Long
        Dim sSelected As String = ""
        Dim sValue As String
        Dim oSorted As SortedList = New SortedList
        Dim oHt As Hashtable
        Dim oTable As DataTable
        Dim sSchema As String
        Dim sTableName As String
        Dim sOption As String
        Dim sOptionHtml As String
        Dim oSb As StringBuilder
        Dim oEntry As DictionaryEntry

        oHt = GetHashtableFromList(sExcludedNames)
        Try
            ' sDbName is not passed here, so the schema lookup runs with its default empty name.
            oTable = GetSchemaTable(sConnectionString, iConnectionType)
        Catch oEx As Exception
            Return "<OPTION>" & HttpUtility.HtmlEncode(Err.Description)
        End Try
        For l = 0 To oTable.Rows.Count - 1
            sSchema = CStr(oTable.Rows(l)("TABLE_SCHEMA") & "")
            sTableName = CStr(oTable.Rows(l)("TABLE_NAME") & "")
            If sSchemaName = "" Or sSchemaName = sSchema Then
                If sSchema = "" Or sSchema = "dbo" Then
                    sValue = sTableName
                Else
                    sValue = sSchema & "." & sTableName
                End If
                If sSchemaName = "" Then
                    sOption = sValue
                Else
                    sOption = sTableName
                End If
                sValue = PadColumnName(sValue, sDbName)
                ' The exclusion list and the selection are compared against the quoted value, so
                ' entries must be written the way PadColumnName produces them.
                If Not oHt.ContainsKey(sValue) Then
                    If Trim(sValue) = Trim(selectedItem) Then
                        sSelected = " SELECTED "
                    End If
                    If Trim(selectedItem) = "" Then
                        selectedItem = sValue
                    End If
                    sOptionHtml = "<OPTION " & sSelected & " value='" & HttpUtility.HtmlEncode(sValue) & "'>" & HttpUtility.HtmlEncode(sOption) & "</OPTION>" & vbCrLf
                    ' The SortedList is keyed by the quoted value, so the same table listed twice
                    ' in the schema would make Add throw.
                    oSorted.Add(sValue, sOptionHtml)
                    sSelected = ""
                End If
            End If
        Next

        oSb = New StringBuilder
        For Each oEntry In oSorted
            oSb.Append(oEntry.Value)
        Next

        Return oSb.ToString

    End Function

    ''' <summary>
    ''' Same naming and quoting as GetTablesSelect, but emitted as
    ''' &lt;table&gt;&lt;id&gt;…&lt;/id&gt;&lt;name&gt;…&lt;/name&gt;&lt;/table&gt; fragments in
    ''' schema-table order, with no exclusions and no encoding. A schema lookup failure returns only
    ''' the error text.
    ''' </summary>
    Function GetTablesXml(ByVal sConnectionString As String, ByVal sDbName As String, ByVal iConnectionType As Integer, ByVal sSchemaName As String) As String
        Dim l As Long
        Dim sValue As String
        Dim oTable As DataTable
        Dim oSb As New StringBuilder
        Dim sSchema As String
        Dim sTableName As String
        Dim sOption As String

        Try
            oTable = GetSchemaTable(sConnectionString, iConnectionType)
        Catch oEx As Exception
            Return Err.Description
        End Try
        For l = 0 To oTable.Rows.Count - 1
            sSchema = CStr(oTable.Rows(l)("TABLE_SCHEMA") & "")
            sTableName = CStr(oTable.Rows(l)("TABLE_NAME") & "")
            If sSchemaName = "" Or sSchemaName = sSchema Then
                If sSchema = "" Or sSchema = "dbo" Then
                    sValue = sTableName
                Else
                    sValue = sSchema & "." & sTableName
                End If
                If sSchemaName = "" Then
                    sOption = sValue
                Else
                    sOption = sTableName
                End If
                sValue = PadColumnName(sValue, sDbName)
                oSb.Append("<table><id>" & sValue & "</id><name>" & sOption & "</name></table>" & vbCrLf)
            End If
        Next

        Return oSb.ToString

    End Function

    ''' <summary>
    ''' Lists each distinct non-empty schema name once, in first-seen order. selectedItem is passed
    ''' ByVal here, so no default selection flows back to the caller.
    ''' </summary>
    Function GetSchemaSelect(ByVal sConnectionString As String, ByVal selectedItem As String, ByVal sDbName As String, ByVal iConnectionType As Integer) As String
        Dim sSelected As String = ""
        Dim oTable As DataTable
        Dim oSb As New StringBuilder
        Dim sSchema As String
        Dim l As Long
        Dim oHt As New Hashtable

        Try
            oTable = GetSchemaTable(sConnectionString, iConnectionType)
        Catch oEx As Exception
            Return "<OPTION>" & HttpUtility.HtmlEncode(Err.Description)
        End Try
        For l = 0 To oTable.Rows.Count - 1
            sSchema = CStr(oTable.Rows(l)("TABLE_SCHEMA") & "")
            If sSchema <> "" And Not oHt.ContainsKey(sSchema) Then
                If Trim(sSchema) = Trim(selectedItem) Then
                    sSelected = " SELECTED "
                End If
                oSb.Append("<OPTION " & sSelected & " value='" & HttpUtility.HtmlEncode(sSchema) & "'>" & HttpUtility.HtmlEncode(sSchema) & "</OPTION>" & vbCrLf)
                sSelected = ""
                oHt.Add(sSchema, True)
            End If
        Next

        Return oSb.ToString

    End Function

    ''' <summary>
    ''' Returns the table's column names, upper-cased, as set keys. sTable is inserted into the SQL
    ''' unchanged, so names that need quoting must already be padded. Columns whose names differ
    ''' only in case would make Add throw.
    ''' </summary>
    Function GetColumnList(ByVal sTable As String, ByVal sConnectionString As String, ByVal iConnectionType As Integer) As Hashtable
        Dim oHt As New Hashtable
        Dim oRows As DataRowCollection
        Dim sColumnName As String
        Dim sSql As String
        Dim i As Integer

        sSql = "select * from " & sTable & " where 0=1"
        oRows = GetDataRowCollection(sSql, sConnectionString, iConnectionType)

        For i = 0 To oRows.Count - 1
            sColumnName = CStr(oRows(i)("ColumnName"))
            oHt.Add(UCase(sColumnName), True)
        Next

        Return oHt
    End Function

    ''' <summary>
    ''' Maps each result column name to a type description built from the schema row's ProviderType,
    ''' size, precision and scale. iConnectionType is declared as String and converted implicitly
    ''' where it is passed on. CInt throws if any of these schema entries is DBNull.
    ''' </summary>
    Function GetColumnSchemaList(ByVal sSql As String, ByVal sConnectionString As String, ByVal iConnectionType As String, ByVal sDbName As String) As Hashtable
        Dim oHt As New Hashtable
        Dim oRows As DataRowCollection = GetDataRowCollection(sSql, sConnectionString, iConnectionType)
        Dim i As Integer
        Dim sColumnName As String
        Dim iSize As Integer
        Dim iNumericPrecision As Integer
        Dim iNumericScale As Integer
        Dim oProviderType As SqlDbType
        Dim sSqlType As String
        Dim oProviderTypeOdbc As System.Data.Odbc.OdbcType
        Dim sOdbcType As String
        Dim oProviderTypeOleDb As OleDbType
        Dim sOleDbType As String
        Dim sProvider As String

        sProvider = GetProvider(iConnectionType)
        If sProvider = "SQL" Then
            For i = 0 To oRows.Count - 1
                sColumnName = CStr(oRows(i)("ColumnName") & "")
                iSize = CInt(oRows(i)("ColumnSize"))
                iNumericPrecision = CInt(oRows(i)("NumericPrecision"))
                iNumericScale = CInt(oRows(i)("NumericScale"))
                ' The integer is cast to the SqlDbType enum, whose name becomes the type text. For
                ' example, Decimal with precision 10 and scale 2 gives "Decimal(10,2)", and
                ' NVarChar with size 50 gives "NVarChar(50)".
                oProviderType = CInt(oRows(i)("ProviderType"))
                If oProviderType = SqlDbType.Decimal Then
                    sSqlType = oProviderType.ToString & "(" & iNumericPrecision & "," & iNumericScale & ")"
                ElseIf oProviderType = SqlDbType.Char Or oProviderType = SqlDbType.NVarChar Or oProviderType = SqlDbType.VarChar Then
                    sSqlType = oProviderType.ToString & "(" & iSize & ")"
                Else
                    sSqlType = oProviderType.ToString
                End If
                oHt.Add(sColumnName, FixDataTypeName(sSqlType, sDbName))
            Next
        ElseIf sProvider = "ODBC" Then
            For i = 0 To oRows.Count - 1
                sColumnName = CStr(oRows(i)("ColumnName") & "")
                iSize = CInt(oRows(i)("ColumnSize"))
                iNumericPrecision = CInt(oRows(i)("NumericPrecision"))
                iNumericScale = CInt(oRows(i)("NumericScale"))
                oProviderTypeOdbc = CInt(oRows(i)("ProviderType"))
                If oProviderTypeOdbc = Odbc.OdbcType.Decimal Or oProviderTypeOdbc = Odbc.OdbcType.Numeric Then
                    sOdbcType = oProviderTypeOdbc.ToString & "(" & iNumericPrecision & "," & iNumericScale & ")"
                ElseIf oProviderTypeOdbc = Odbc.OdbcType.Char Or oProviderTypeOdbc = Odbc.OdbcType.VarChar Then
                    sOdbcType = oProviderTypeOdbc.ToString & "(" & iSize & ")"
                ElseIf oProviderTypeOdbc = Odbc.OdbcType.NChar Or oProviderTypeOdbc = Odbc.OdbcType.NVarChar Then
                    ' Both NChar and NVarChar are written as "char(n)" here, not as varchar.
                    sOdbcType = "char(" & iSize & ")"
                Else
                    sOdbcType = oProviderTypeOdbc.ToString
                End If
                oHt.Add(sColumnName, FixDataTypeName(sOdbcType, sDbName))
            Next
        Else
            For i = 0 To oRows.Count - 1
                sColumnName = CStr(oRows(i)("ColumnName") & "")
                iSize = CInt(oRows(i)("ColumnSize"))
                iNumericPrecision = CInt(oRows(i)("NumericPrecision"))
                iNumericScale = CInt(oRows(i)("NumericScale"))
                oProviderTypeOleDb = CInt(oRows(i)("ProviderType"))
                ' Rewrites several OleDb types into SQL-style names: Currency to "money", Double
                ' to "float", UnsignedTinyInt to "tinyint", VarWChar of size 100 to
                ' "varchar(100)". WChar and the two long text types become "char(n)". DBTimeStamp
                ' and DBDate are renamed afterwards by FixDataTypeName.
                If oProviderTypeOleDb = OleDbType.Decimal Or oProviderTypeOleDb = OleDbType.Numeric Then
                    sOleDbType = oProviderTypeOleDb.ToString & "(" & iNumericPrecision & "," & iNumericScale & ")"
                ElseIf oProviderTypeOleDb = OleDbType.Currency Then
                    sOleDbType = "money"
                ElseIf oProviderTypeOleDb = OleDbType.Double Then
                    sOleDbType = "float"
                ElseIf oProviderTypeOleDb = OleDbType.UnsignedTinyInt Then
                    sOleDbType = "tinyint"
                ElseIf oProviderTypeOleDb = OleDbType.Char Or oProviderTypeOleDb = OleDbType.VarChar Then
                    sOleDbType = oProviderTypeOleDb.ToString & "(" & iSize & ")"
                ElseIf oProviderTypeOleDb = OleDbType.WChar Or oProviderTypeOleDb = OleDbType.LongVarChar Or oProviderTypeOleDb = OleDbType.LongVarWChar Then
                    sOleDbType = "char(" & iSize & ")"
                ElseIf oProviderTypeOleDb = OleDbType.VarWChar Then
                    sOleDbType = "varchar(" & iSize & ")"
                Else
                    sOleDbType = oProviderTypeOleDb.ToString
                End If
                oHt.Add(sColumnName, FixDataTypeName(sOleDbType, sDbName))
            Next
        End If

        Return oHt

    End Function

    ''' <summary>
    ''' Renames only the enum names "DBTimeStamp" and "DBDate": to "Date" for "ORA" or "DB2",
    ''' otherwise to "DateTime". Every other type text is returned unchanged.
    ''' </summary>
    Private Function FixDataTypeName(ByVal sType As String, ByVal sDbName As String) As String
        Select Case sType
            Case "DBTimeStamp", "DBDate"
                If sDbName = "ORA" Or sDbName = "DB2" Then
                    Return "Date"
                Else
                    Return "DateTime"
                End If
            Case Else
                Return sType
        End Select
    End Function

    ''' <summary>
    ''' Finds the named column in the query's schema with a trimmed, case-insensitive match; the
    ''' first match wins. If none matches, the empty type name falls through GetDataType to "N".
    ''' </summary>
    Function GetColumnDataType(ByVal sSql As String, ByVal sColumnName As String, ByVal sConnectionString As String, ByVal iConnectionType As Integer) As String
        Dim oRows As DataRowCollection
        Dim sColName As String
        Dim sType As String = ""
        Dim i As Integer

        oRows = GetDataRowCollection(sSql, sConnectionString, iConnectionType)
        For i = 0 To oRows.Count - 1
            sColName = CStr(oRows(i)("ColumnName"))
            If LCase(Trim(sColumnName)) = LCase(Trim(sColName)) Then
                sType = CStr(oRows(i)("DATATYPE").FullName)
                Exit For
            End If
        Next

        Return GetDataType(sType)
    End Function

    ''' <summary>
    ''' Reduces a .NET type name to a one-letter code: "S" for String and Guid, "D" for DateTime,
    ''' "I" for Byte[], and "B" for Boolean. Every other name, including the empty one, becomes "N".
    ''' </summary>
    Function GetDataType(ByVal sType As String) As String
        Select Case sType
            Case "System.String", "System.Guid"
                Return "S"
            Case "System.DateTime"
                Return "D"
            Case "System.Byte[]"
                Return "I"
            Case "System.Boolean"
                Return "B"
            Case Else
                Return "N"
        End Select
    End Function

    ''' <summary>
    ''' Maps the type code to a CSS colour used in GetSelectFromColumns. "S" gets no colour, so
    ''' those options carry no style attribute.
    ''' </summary>
    Function GetDataTypeColor(ByVal sType As String) As String
        Select Case sType
            Case "S"
                Return ""
            Case "D"
                Return "green"
            Case "I"
                Return "red"
            Case "B"
                Return "deepSkyBlue"
            Case Else
                Return "navy"
        End Select
    End Function

    ''' <summary>
    ''' Turns a value into a SQL literal by type code and database. For "JET", N and B are left raw,
    ''' D is wrapped in #…#, and others are quoted. Elsewhere only N is left raw. A database name
    ''' beginning "SQL" gets a Unicode N'…' literal, so O'Brien becomes N'O''Brien'.
    ''' </summary>
    Function PadSqlValue(ByVal sValue As String, ByVal sType As String, ByVal sDbName As String) As String
        Select Case sDbName
            Case "JET"
                If sType = "N" Or sType = "B" Then
                    Return sValue
                ElseIf sType = "D" Then
                    Return "#" & sValue & "#"
                Else
                    Return "'" & PadQuotes(sValue) & "'"
                End If
            Case Else
                If sType = "N" Then
                    Return sValue
                ElseIf Left(sDbName, 3) = "SQL" Then
                    Return "N'" & PadQuotes(sValue) & "'"
                Else
                    Return "'" & PadQuotes(sValue) & "'"
                End If
        End Select
    End Function

    ''' <summary>
    ''' Doubles single quotes so the text can sit inside a quoted SQL literal; empty input returns
    ''' "".
    ''' </summary>
    Function PadQuotes(ByVal s As String) As String
        If s = "" Then
            Return ""
        Else
            Return CStr(s & "").Replace("'", "''")
        End If
    End Function

    ''' <summary>
    ''' Case-insensitive membership test of the trimmed text against a space-separated list of
    ''' reserved words and type names. The list is split and scanned linearly on every call, and
    ''' repeated words in it do no harm.
    ''' </summary>
    Private Function IsKeyword(ByVal sText As String) As Boolean
        Dim sKeywords As String() = "absolute action ada add all allocate alter and any are as asc assertion at authorization avg backup begin between bit bit_length both break browse bulk by cascade cascaded case cast catalog char char_length character character_length check checkpoint close clustered coalesce collate collation column commit compute connect connection constraint constraints contains containstable continue convert corresponding count create cross current current_date current_time current_timestamp current_user cursor database date day dbcc deallocate dec declare default deferrable deferred delete deny desc describe descriptor diagnostics disconnect disk distinct distributed domain double drop dump else end end-exec errlvl escape except exception exec execute exists exit external extract false fetch file fillfactor first for foreign fortran found freetext freetexttable from full function get global go goto grant group having holdlock hour identity identity_insert identitycol if immediate in include index indicator initially inner input insensitive insert intersect interval into is isolation join key kill language last leading left level like lineno load local lower match max merge min minute module month names national natural nchar next no nocheck nonclustered none not null nullif numeric octet_length of off offsets on only open opendatasource openquery openrowset openxml option or order outer output over overlaps pad partial pascal percent pivot plan position precision prepare preserve primary print prior privileges proc procedure public raiserror read readtext real reconfigure references relative replication restore restrict return revert revoke right rollback rowcount rowguidcol rows rule save schema scroll second section securityaudit select session session_user set set setuser shutdown size some space sql sqlca sqlcode sqlerror sqlstate sqlwarning statistics substring sum system_user table tablesample temporary textsize then time timezone_hour timezone_minute to top trailing tran transaction translate translation trigger trim true truncate tsequal union unique unknown unpivot update updatetext upper usage use user using value values varying view waitfor when whenever where while with work write writetext year zone bigint binary bit char character currency datetime dec decimal float image int integer money nchar ntext numeric nvarchar real smalldatetime smallint smallmoney sql_variant sysname text timestamp tinyint uniqueidentifier varbinary varchar".Split(" "c)
        Dim sKeyword As String

        For Each sKeyword In sKeywords
            If Trim(sKeyword) = Trim(LCase(sText)) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Quotes a possibly schema-qualified name when needed. Unless bPadEverything is set, it quotes
    ''' only names with a space, hyphen or slash, a leading digit, or keyword text. The text before
    ''' the first dot is treated as the schema and only the rest is quoted. For example, "order"
    ''' with "ORA" becomes "order" in double quotes, and "dbo.My Table" with "SQL" becomes "dbo.[My
    ''' Table]".
    ''' </summary>
    Function PadColumnName(ByVal sTable As String, ByVal sDbName As String, Optional ByVal bPadEverything As Boolean = False) As String
        If sDbName = "" Or sTable = "" Then
            Return CStr(sTable & "")
        End If
        If Not bPadEverything Then
            If Trim(sTable).IndexOf(" ") = -1 _
            AndAlso Trim(sTable).IndexOf("-") = -1 _
            AndAlso Trim(sTable).IndexOf("/") = -1 _
            AndAlso Not IsNumeric(Left(Trim(sTable), 1)) _
            AndAlso Not IsKeyword(sTable) _
            Then
                Return sTable
            End If
        End If

        Dim sSchema As String = ""
        Dim iIndex As Integer = sTable.IndexOf(".")
        If iIndex <> -1 Then
            sSchema = sTable.Substring(0, iIndex)
            sTable = sTable.Substring(iIndex + 1)
        End If

        ' Uses double quotes for ORA and DB2, backticks for MySql and brackets for everything
        ' else. Quoting is skipped if the opening quote character already appears, to avoid
        ' wrapping a name twice.
        If sDbName = "ORA" Or sDbName = "DB2" Then
            If sTable.IndexOf(Chr(34)) = -1 Then
                sTable = Chr(34) & sTable & Chr(34)
            End If
        ElseIf sDbName = "MySql" Then
            If sTable.IndexOf("`") = -1 Then
                sTable = "`" & sTable & "`"
            End If
        Else
            If sTable.IndexOf("[") = -1 Then
                sTable = "[" & sTable & "]"
            End If
        End If

        If iIndex <> -1 Then
            Return sSchema & "." & sTable
        Else
            Return sTable
        End If

    End Function

    ''' <summary>
    ''' Always quotes the whole text in the dialect's style unless the quote character is already
    ''' present or sDbName is empty. There is no schema split, so "dbo.T" with "SQL" becomes
    ''' "[dbo.T]".
    ''' </summary>
    Function PadTableName(ByVal sTable As String, ByVal sDbName As String) As String

        If sDbName = "" Then
            Return sTable
        End If

        If sDbName = "ORA" Or sDbName = "DB2" Then
            If sTable.IndexOf(Chr(34)) = -1 Then
                Return Chr(34) & sTable & Chr(34)
            Else
                Return sTable
            End If
        ElseIf sDbName = "MySql" Then
            If sTable.IndexOf("`") = -1 Then
                Return "`" & sTable & "`"
            Else
                Return sTable
            End If
        Else
            If sTable.IndexOf("[") = -1 Then
                Return "[" & sTable & "]"
            Else
                Return sTable
            End If
        End If

        Return sTable

    End Function

    ''' <summary>
    ''' Upserts one row. The SELECT is loaded with key information, the hashtable's column-name keys
    ''' and values are written into the first row (or a new row when none came back), and the
    ''' adapter's command builder generates the UPDATE or INSERT. iConnectionType is text, and CInt
    ''' throws if it is not numeric.
    ''' </summary>
    Sub UpdateTable(ByVal sSql As String, ByVal sConnectionString As String, ByVal iConnectionType As String, ByRef oHashtable As Hashtable)
        Dim oDs As New DataSet
        Dim oEnumerator As IDictionaryEnumerator
        Dim sProvider As String

        Dim oConnection1 As New SqlClient.SqlConnection
        Dim oDataAdapter1 As New SqlClient.SqlDataAdapter
        Dim oDataBuilder1 As SqlClient.SqlCommandBuilder
        Dim oConnection2 As New Odbc.OdbcConnection
        Dim oDataAdapter2 As New Odbc.OdbcDataAdapter
        Dim oDataBuilder2 As Odbc.OdbcCommandBuilder
        Dim oConnection3 As New OleDb.OleDbConnection
        Dim oDataAdapter3 As New OleDb.OleDbDataAdapter
        Dim oDataBuilder3 As OleDb.OleDbCommandBuilder
        Dim oDataTable As DataTable
        Dim oDataRow As DataRow

        sProvider = GetProvider(CInt(iConnectionType))
        If sProvider = "SQL" Then
            oConnection1 = New SqlClient.SqlConnection(sConnectionString)
            oDataAdapter1 = New SqlClient.SqlDataAdapter(sSql, oConnection1)
            oDataBuilder1 = New SqlClient.SqlCommandBuilder(oDataAdapter1)
            oConnection1.Open()
            ' AddWithKey brings the primary key into the DataTable. The command builder needs that
            ' key to generate the UPDATE's WHERE clause.
            oDataAdapter1.MissingSchemaAction = MissingSchemaAction.AddWithKey
            oDataAdapter1.Fill(oDs)
        ElseIf sProvider = "ODBC" Then
            oConnection2 = New Odbc.OdbcConnection(sConnectionString)
            oDataAdapter2 = New Odbc.OdbcDataAdapter(sSql, oConnection2)
            oDataBuilder2 = New Odbc.OdbcCommandBuilder(oDataAdapter2)
            oConnection2.Open()
            oDataAdapter2.MissingSchemaAction = MissingSchemaAction.AddWithKey
            oDataAdapter2.Fill(oDs)
        Else
            oConnection3 = New OleDb.OleDbConnection(sConnectionString)
            oDataAdapter3 = New OleDb.OleDbDataAdapter(sSql, oConnection3)
            oDataBuilder3 = New OleDb.OleDbCommandBuilder(oDataAdapter3)
            oConnection3.Open()
            oDataAdapter3.MissingSchemaAction = MissingSchemaAction.AddWithKey
            oDataAdapter3.Fill(oDs)
        End If

        oDataTable = oDs.Tables(0)

        ' Only the first returned row is changed, so the SELECT should identify a single row. An
        ' empty result switches to inserting.
        If oDataTable.Rows.Count = 0 Then
            oDataRow = oDataTable.NewRow
        Else
            oDataRow = oDataTable.Rows(0)
        End If

        oEnumerator = oHashtable.GetEnumerator
        Do While (oEnumerator.MoveNext() = True)
            ' Each key must name a column of the result, or the indexer throws. Values are
            ' converted to the column's type on assignment.
            oDataRow(oEnumerator.Key) = oEnumerator.Value
        Loop

        ' The new row is added only after it is filled, so it enters the table in the Added state
        ' and Update issues an INSERT for it.
        If oDataTable.Rows.Count = 0 Then
            oDataTable.Rows.Add(oDataRow)
        End If

        ' The provider is looked up again to pick the same adapter and connection used for Fill.
        ' Update then writes the changes, and the connection opened before Fill is closed.
        sProvider = GetProvider(CInt(iConnectionType))
        If sProvider = "SQL" Then
            oDataAdapter1.Update(oDataTable)
            oConnection1.Close()
        ElseIf sProvider = "ODBC" Then
            oDataAdapter2.Update(oDataTable)
            oConnection2.Close()
        Else
            oDataAdapter3.Update(oDataTable)
            oConnection3.Close()
        End If

    End Sub

End Class
