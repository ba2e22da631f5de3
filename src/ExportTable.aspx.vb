Imports System.Web

Public Class ExportTable
    Inherits DbAdminBase

    ''' <summary>
    ''' Handles the export request: it reads the table name and export options from hidden form
    ''' fields, opens a reader on "select * from" that table, writes a header from the schema and
    ''' one record per data row, then closes the output and ends the response so nothing else of the
    ''' page is sent.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(False, True)
        sTableName = Request.Form("hdnTable")
        ' With no posted table name the handler returns before any headers are set or any data is
        ' written.
        If sTableName = "" Then Exit Sub
        sConnectionId = Request.Form("hdnConnectionId")
        SetConnection()
        UpdateConnectionStringDb()

        Dim dbManager As New DbManagerNS.DbManager(Application)
        ' For ORA the padded name is qualified with sDatabaseName when it has no dot, so "EMP"
        ' becomes sDatabaseName & "." & its padded form; names that already contain a dot are kept
        ' as they are.
        Dim sTableNameFull As String = dbManager.PadColumnName(sTableName, sDbName, True)
        If sDbName = "ORA" AndAlso sTableNameFull.IndexOf(".") = -1 Then
            sTableNameFull = sDatabaseName & "." & sTableNameFull
        End If

        Dim sCsvTop As String = Request.Form("hdnCsvTop")
        Dim sCsvFieldTerm As String = Request.Form("hdnCsvFieldTerm")
        Dim sCsvLineTerm As String = Request.Form("hdnCsvLineTerm")
        Dim sExportMode As String = Request.Form("hdnExportMode")

        ' Only xls gets the Excel MIME type; every other mode is sent as octet-stream with the
        ' mode string as the file extension, so "csv" gives the URL-encoded table name plus
        ' ".csv".
        If sExportMode = "xls" Then
            Response.AddHeader("content-disposition", "attachment; filename=" & Server.UrlEncode(sTableName) & ".xls")
            Response.ContentType = "application/vnd.ms-excel"
        Else
            Response.ContentType = "application/octet-stream"
            Response.AddHeader("content-disposition", "attachment; filename=" & Server.UrlEncode(sTableName) & "." & sExportMode)
        End If

        ' Maps each column index to its full .NET type name, so the row loop can find byte-array
        ' columns without reading the schema again.
        Dim ht As Hashtable = New Hashtable
        Dim sExportSql As String = "select * from " & sTableNameFull
        Dim dataReader As New DataAccess.GenericDataReader(Application)
        dataReader.SetCommonDataReader(sExportSql, sConnectionString, iConnectionType)

        ' Opening wrappers: xls and htm share one HTML table, xml gets a root element, and csv and
        ' sql have none.
        If sExportMode = "xls" OrElse sExportMode = "htm" Then
            Response.Write("<table border=""1"" cellspacing=""0"" cellpadding=""1"">")
            Response.Write("<tr>" & vbCrLf)
        ElseIf sExportMode = "xml" Then
            Response.Write("<data>" & vbCrLf)
        End If

        'insert queries
        Dim sValue As String
        ' Collects the comma-separated padded column names once, and that list is reused in every
        ' INSERT statement.
        Dim sSqlInsert As String = ""

        Dim dtColumns As DataRowCollection = dataReader.GetSchemaTable
        Dim iColumn As Integer
        Dim sColumnName As String
        Dim sColumnType As String

        For iColumn = 0 To dtColumns.Count - 1
            sColumnName = dtColumns.Item(iColumn)("ColumnName")
            sColumnType = dtColumns.Item(iColumn)("DATATYPE").FullName
            ht.Add(iColumn, sColumnType)

            If sExportMode = "xls" OrElse sExportMode = "htm" Then
                Response.Write("<th>" & HttpUtility.HtmlEncode(sColumnName) & "</th>")
            ElseIf sExportMode = "csv" AndAlso sCsvTop = "1" Then
                If iColumn > 0 Then
                    If sCsvFieldTerm = "t" Then
                        Response.Write(vbTab)
                    ElseIf sCsvFieldTerm = "c" Then
                        Response.Write(",")
                    End If
                End If
                Response.Write(PadCsvValue(sColumnName))
            ElseIf sExportMode = "sql" Then
                ' A separator goes before every column except the first, e.g. "[a], [b]" if
                ' padding adds brackets.
                If iColumn <> 0 Then sSqlInsert &= ", "
                sSqlInsert &= dbManager.PadColumnName(sColumnName, sDbName)
            End If
        Next

        If sExportMode = "xls" OrElse sExportMode = "htm" Then
            Response.Write("</tr>" & vbCrLf)
        ElseIf sExportMode = "csv" AndAlso sCsvTop = "1" Then
            ' The line terminator follows the header only when a CSV header was actually written.
            SetCsvLineTerm(sCsvLineTerm)
        End If

        Dim iCount As Int64 = 0
        Do While dataReader.Read
            iCount += 1
            ' Cleared for each row so that the values of one row never carry into the next INSERT.
            Dim stValues As String = ""
            If sExportMode = "xls" OrElse sExportMode = "htm" Then
                Response.Write("<tr>" & vbCrLf)
            ElseIf sExportMode = "xml" Then
                Response.Write("<row>" & vbCrLf)
            End If

            For iColumn = 0 To dtColumns.Count - 1

                ' Binary columns, found through the type names saved in ht, are hex-encoded; a
                ' null binary value becomes an empty string.
                If Not ht(iColumn) = "System.Byte[]" Then
                    sValue = dataReader.GetValue(iColumn) & ""
                Else
                    If Not IsDBNull(dataReader.GetRawValue(iColumn)) Then
                        Dim bytes As Byte() = dataReader.GetRawValue(iColumn)
                        ' For example, bytes 0x0A and 0xFF give "0x0AFF".
                        sValue = GetHexString(bytes)
                    Else
                        sValue = ""
                    End If
                End If

                If sExportMode = "xls" OrElse sExportMode = "htm" Then
                    Response.Write("<td>" & HttpUtility.HtmlEncode(sValue) & "</td>" & vbCrLf)
                ElseIf sExportMode = "xml" Then
                    Dim sTag As String = dtColumns.Item(iColumn)("ColumnName")
                    ' Columns that GetDataType puts in category "S" have their text HTML-encoded
                    ' through EncloseTagX; all other values go through EncloseTag unchanged, and
                    ' the column name is used as the tag in both cases.
                    Dim dataType As String = dbManager.GetDataType(dtColumns.Item(iColumn)("DATATYPE").FullName)
                    If dataType = "S" Then
                        Response.Write(EncloseTagX(sTag, sValue) & vbCrLf)
                    Else
                        Response.Write(EncloseTag(sTag, sValue) & vbCrLf)
                    End If
                ElseIf sExportMode = "csv" Then
                    If iColumn > 0 Then
                        If sCsvFieldTerm = "t" Then
                            Response.Write(vbTab)
                        ElseIf sCsvFieldTerm = "c" Then
                            Response.Write(",")
                        End If
                    End If
                    Response.Write(PadCsvValue(sValue))
                ElseIf sExportMode = "sql" Then
                    If stValues <> "" Then stValues &= ", "
                    ' SQL mode reads the raw value rather than sValue, so nulls, booleans, dates
                    ' and binaries get literal forms from GetValueString.
                    stValues &= GetValueString(dataReader.GetRawValue(iColumn))
                End If
            Next

            If sExportMode = "xls" OrElse sExportMode = "htm" Then
                Response.Write("</tr>" & vbCrLf)
            ElseIf sExportMode = "xml" Then
                Response.Write("</row>" & vbCrLf)
            ElseIf sExportMode = "csv" Then
                SetCsvLineTerm(sCsvLineTerm)
            ElseIf sExportMode = "sql" Then
                ' One statement per row, e.g. INSERT INTO T (a, b) VALUES (1, 'x').
                Response.Write("INSERT INTO " & sTableNameFull & " (" & sSqlInsert & ") ")
                Response.Write("VALUES (" & stValues & ")" & vbCrLf)
            End If
        Loop
        ' The reader is closed before the closing wrapper is written.
        dataReader.Close()
        If sExportMode = "xls" OrElse sExportMode = "htm" Then
            Response.Write("</table>" & vbCrLf & vbCrLf)
        ElseIf sExportMode = "xml" Then
            Response.Write("</data>" & vbCrLf)
        End If
        Response.End()
    End Sub

    Private Function EncloseTag(ByRef sTag As String, ByRef sValue As String) As String

        Return "<" & sTag & ">" & sValue & "</" & sTag & ">"

    End Function

    Private Function EncloseTagX(ByRef sTag As String, ByRef sValue As String) As String

        Return "<" & sTag & ">" & HttpUtility.HtmlEncode(sValue) & "</" & sTag & ">"

    End Function

    ''' <summary>
    ''' Doubles every embedded quote and wraps the value in quotes when it has a space, a quote, a
    ''' comma or any line break; for example, say "hi" becomes "say ""hi""".
    ''' </summary>
    Private Function PadCsvValue(ByVal sVal As String) As String

        Dim bQuote As Boolean = False

        If sVal.IndexOf("""") <> -1 Then
            sVal = Replace(sVal, """", """""")
            bQuote = True
        End If

        If sVal.IndexOf(" ") <> -1 _
        OrElse bQuote _
        OrElse sVal.IndexOf(",") <> -1 _
        OrElse sVal.IndexOf(vbCrLf) <> -1 _
        OrElse sVal.IndexOf(vbLf) <> -1 _
        OrElse sVal.IndexOf(vbCr) <> -1 Then
            Return """" & sVal & """"
        Else
            Return sVal
        End If

    End Function

    ''' <summary>
    ''' Writes CR+LF, CR or LF for "CrLf", "Cr" or "Lf"; any other value writes nothing.
    ''' </summary>
    Private Sub SetCsvLineTerm(ByVal sCsvLineTerm As String)

        If sCsvLineTerm = "CrLf" Then
            Response.Write(vbCrLf)
        ElseIf sCsvLineTerm = "Cr" Then
            Response.Write(vbCr)
        ElseIf sCsvLineTerm = "Lf" Then
            Response.Write(vbLf)
        End If

    End Sub

    ''' <summary>
    ''' Builds a SQL literal from a raw value: DBNull, Image and Bitmap become NULL, booleans become
    ''' 1 or 0, and dates use invariant yyyy-MM-dd HH:mm:ss in quotes. Strings have their single
    ''' quotes doubled and get an N prefix when sDbName starts with "SQL". Other values go through
    ''' invariant Convert.ToString, so 1.5 is always written with a dot.
    ''' </summary>
    Private Function GetValueString(ByVal obj As Object) As String

        If IsDBNull(obj) Then
            Return "NULL"
        End If

        Dim stName As String = obj.GetType.FullName
        Dim stValue As String

        If stName = "System.Boolean" Then
            If obj = True Then
                Return "1"
            Else
                Return "0"
            End If
        ElseIf stName = "System.String" Then
            stValue = obj
            ' For example, O'Neil becomes N'O''Neil' when sDbName starts with "SQL" and 'O''Neil'
            ' otherwise.
            If Left(sDbName, 3) = "SQL" Then
                Return "N'" & stValue.Replace("'", "''") & "'"
            Else
                Return "'" & stValue.Replace("'", "''") & "'"
            End If
        ElseIf stName = "System.DateTime" Then
            Return "'" & CDate(obj).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
        ElseIf stName = "System.Drawing.Image" Then
            Return "NULL"
        ElseIf stName = "System.Drawing.Bitmap" Then
            Return "NULL"
        ElseIf stName = "System.Byte[]" Then
            stValue = GetHexString(obj)
            ' GetHexString returns "" for an empty array, so the literal "0x" stands for zero
            ' bytes here.
            If stValue = "" Then Return "0x"
            Return stValue
        Else
            Return Convert.ToString(obj, System.Globalization.CultureInfo.InvariantCulture)
        End If

    End Function

    ''' <summary>
    ''' Appends two uppercase hex digits per byte and puts "0x" in front; bHasBytes makes an empty
    ''' array return "" rather than a bare "0x".
    ''' </summary>
    Private Function GetHexString(ByRef bytes As Byte()) As String

        Dim b As Byte
        Dim sb As New Text.StringBuilder
        Dim bHasBytes As Boolean = False

        For Each b In bytes
            sb.Append(b.ToString("X2"))
            bHasBytes = True
        Next

        If bHasBytes Then
            Return "0x" & sb.ToString
        Else
            Return ""
        End If

    End Function

End Class
