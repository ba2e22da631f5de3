' Stand-in for System.Data.OleDb (not implemented by Mono) and for SQL Server, which this host lacks.
' Compiled into DbAdmin.dll off Windows only. Each class hands on to System.Data.Odbc and the MariaDB ODBC
' driver. A SQLOLEDB/SQLNCLI string (the app's own DBAdmin database) is mapped to an ODBC string and the
' T-SQL the app sends is rewritten for MariaDB; any other provider's string (e.g. MSDASQL) is passed on as it is.
Imports System.Data.Odbc
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        [Double] = 5
        Currency = 6
        [Decimal] = 14
        UnsignedTinyInt = 17
        [Char] = 129
        WChar = 130
        Numeric = 131
        VarChar = 200
        LongVarChar = 201
        VarWChar = 202
        LongVarWChar = 203
    End Enum

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
        Public Shared ReadOnly Views As New Guid("c8b5222c-5cf3-11ce-ade5-00aa0044773d")
    End Class

    Public Class OleDbConnection
        Friend Inner As OdbcConnection
        Friend TSql As Boolean

        Public Sub New(Optional ByVal connectionString As String = "")
            Dim keys As New Hashtable(StringComparer.OrdinalIgnoreCase)
            For Each part As String In (connectionString & "").Split(";"c)
                Dim i As Integer = part.IndexOf("="c)
                If i > 0 Then keys(part.Substring(0, i).Trim()) = part.Substring(i + 1).Trim()
            Next
            Dim provider As String = UCase(keys("Provider") & "")
            TSql = provider.StartsWith("SQLOLEDB") Or provider.StartsWith("SQLNCLI")
            If TSql Then
                connectionString = "Driver={MariaDB Unicode};Server=" & keys("Data Source") & ";Database=" & keys("Initial Catalog") & _
                    ";User=" & keys("User ID") & ";Password=" & keys("Password") & ";Option=67108864"
            Else
                connectionString = Regex.Replace(connectionString, "(^|;)\s*Provider\s*=[^;]*", "")
            End If
            Inner = New OdbcConnection(connectionString.TrimStart(";"c))
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        ' Tables (restriction 4 = TABLE/VIEW) and Views of the current database, as OLE DB lays them out: the database
        ' is the catalog and there is no schema.
        Public Function GetOleDbSchemaTable(ByVal schema As Guid, ByVal restrictions As Object()) As DataTable
            Dim sType As String = ""
            ' Only index 3 of the restrictions, the table type, is used. The real method also
            ' filters on catalog, schema and table name, and its rows carry more columns, such as
            ' TABLE_GUID, DESCRIPTION and the dates.
            If schema = OleDbSchemaGuid.Views Then
                sType = "VIEW"
            ElseIf restrictions IsNot Nothing AndAlso restrictions.Length > 3 Then
                sType = restrictions(3) & ""
            End If
            Dim cmd As New OdbcCommand("SELECT TABLE_SCHEMA AS TABLE_CATALOG, NULL AS TABLE_SCHEMA, TABLE_NAME," & _
                " CASE TABLE_TYPE WHEN 'VIEW' THEN 'VIEW' WHEN 'SYSTEM VIEW' THEN 'SYSTEM VIEW' ELSE 'TABLE' END AS TABLE_TYPE" & _
                " FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = DATABASE() ORDER BY TABLE_NAME", Inner)
            Dim oTable As New DataTable
            Call New OdbcDataAdapter(cmd).Fill(oTable)
            If sType <> "" Then
                For Each oRow As DataRow In oTable.Select("TABLE_TYPE <> '" & sType.Replace("'", "''") & "'")
                    oRow.Delete()
                Next
                oTable.AcceptChanges()
            End If
            Return oTable
        End Function

        ' The T-SQL that the app's own SQL uses, in MariaDB's words.
        Friend Function Translate(ByVal sql As String) As String
            If Not TSql Then Return sql
            sql = Regex.Replace(sql, "\[([^\[\]']+)\]", "`$1`")
            sql = Regex.Replace(sql, "GETDATE\(\)", "NOW()", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "IDENTITY\(1,\s*1\)", "AUTO_INCREMENT", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "([\w\.]+)\s*\+\s*' '\s*\+\s*([\w\.]+)", "CONCAT($1, ' ', $2)")
            Dim m As Match = Regex.Match(sql, "^\s*select\s+top\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then sql = "select " & m.Groups(2).Value & " limit " & m.Groups(1).Value
            Return sql
        End Function
    End Class

    Public Class OleDbCommand
        Friend Inner As OdbcCommand
        Private _conn As OleDbConnection

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            _conn = connection
            Inner = New OdbcCommand(connection.Translate(sql), connection.Inner)
        End Sub

        Public ReadOnly Property Parameters() As OdbcParameterCollection
            Get
                Return Inner.Parameters
            End Get
        End Property

        Public Property CommandTimeout() As Integer
            Get
                Return Inner.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                Inner.CommandTimeout = value
            End Set
        End Property

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Inner.ExecuteReader())
        End Function

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Return New OleDbDataReader(Inner.ExecuteReader(behavior))
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function

        ' "insert ...; select @@IDENTITY" runs as two statements on the one connection.
        Public Function ExecuteScalar() As Object
            Dim m As Match = Regex.Match(Inner.CommandText, "^(.*);\s*(select\s+@@IDENTITY)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If _conn.TSql And m.Success Then
                Call New OdbcCommand(m.Groups(1).Value, Inner.Connection).ExecuteNonQuery()
                Return New OdbcCommand(m.Groups(2).Value, Inner.Connection).ExecuteScalar()
            End If
            Return Inner.ExecuteScalar()
        End Function
    End Class

    Public Class OleDbDataReader
        Private _dr As OdbcDataReader

        Friend Sub New(ByVal dr As OdbcDataReader)
            _dr = dr
        End Sub

        Public Function Read() As Boolean
            Return _dr.Read()
        End Function

        Public Function NextResult() As Boolean
            Return _dr.NextResult()
        End Function

        Public Sub Close()
            _dr.Close()
        End Sub

        Public ReadOnly Property FieldCount() As Integer
            Get
                Return _dr.FieldCount
            End Get
        End Property

        Public ReadOnly Property HasRows() As Boolean
            Get
                Return _dr.HasRows
            End Get
        End Property

        Public Function GetOrdinal(ByVal name As String) As Integer
            Return _dr.GetOrdinal(name)
        End Function

        Public Function GetValue(ByVal i As Integer) As Object
            Return _dr.GetValue(i)
        End Function

        Public Function GetBoolean(ByVal i As Integer) As Boolean
            ' Converts the value, so an integer 1 gives True. The real OleDbDataReader.GetBoolean
            ' does no conversion and throws InvalidCastException for a value that is not Boolean.
            Return Convert.ToBoolean(_dr.GetValue(i))
        End Function

        Public Function GetDateTime(ByVal i As Integer) As DateTime
            Return _dr.GetDateTime(i)
        End Function

        Public Function GetDecimal(ByVal i As Integer) As Decimal
            Return _dr.GetDecimal(i)
        End Function

        Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer As Byte(), ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Return _dr.GetBytes(i, fieldOffset, buffer, bufferOffset, length)
        End Function

        Public Function GetFieldType(ByVal i As Integer) As Type
            Return _dr.GetFieldType(i)
        End Function

        Public Function GetSchemaTable() As DataTable
            Return _dr.GetSchemaTable()
        End Function
    End Class

    Public Class OleDbDataAdapter
        Friend Inner As New OdbcDataAdapter

        Public Sub New()
        End Sub

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            Inner = New OdbcDataAdapter(New OleDbCommand(sql, connection).Inner)
        End Sub

        Public ReadOnly Property TableMappings() As Common.DataTableMappingCollection
            Get
                Return Inner.TableMappings
            End Get
        End Property

        Public Property MissingSchemaAction() As MissingSchemaAction
            Get
                Return Inner.MissingSchemaAction
            End Get
            Set(ByVal value As MissingSchemaAction)
                Inner.MissingSchemaAction = value
            End Set
        End Property

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Return Inner.Fill(dataSet)
        End Function

        Public Function Update(ByVal dataTable As DataTable) As Integer
            Return Inner.Update(dataTable)
        End Function
    End Class

    Public Class OleDbCommandBuilder
        Private _builder As OdbcCommandBuilder

        Public Sub New(ByVal adapter As OleDbDataAdapter)
            _builder = New OdbcCommandBuilder(adapter.Inner)
        End Sub
    End Class

End Namespace
