' Stand-in for the ADODB.Connection COM object (ADO), which this host lacks. Compiled into DbAdmin.dll off Windows
' only; CreateObject("ADODB.Connection") finds the class by its ProgId. Only what DbManager.GetAdoSchemaTable calls:
' Open, OpenSchema(20) (adSchemaTables) and Close, answered over System.Data.Odbc from INFORMATION_SCHEMA.TABLES of
' the connection's current database (TABLE_TYPE "TABLE" or "VIEW"; TABLE_SCHEMA empty, as MariaDB's databases are
' catalogs, so the pages name a table without its database).
Imports System.Data.Odbc
Imports System.Runtime.InteropServices

Namespace Global.ADODB

    <ProgId("ADODB.Connection")>
    Public Class Connection
        Private _connection As OdbcConnection

        Public Sub Open(ByVal connectionString As String)
            _connection = New OdbcConnection(connectionString)
            _connection.Open()
        End Sub

        Public Function OpenSchema(ByVal schema As Integer) As Recordset
            Dim cmd As New OdbcCommand("SELECT TABLE_NAME, NULL AS TABLE_SCHEMA," & _
                " CASE TABLE_TYPE WHEN 'BASE TABLE' THEN 'TABLE' ELSE TABLE_TYPE END AS TABLE_TYPE" & _
                " FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = DATABASE() ORDER BY TABLE_NAME", _connection)
            Dim oTable As New DataTable
            Call New OdbcDataAdapter(cmd).Fill(oTable)
            Return New Recordset(oTable)
        End Function

        Public Sub Close()
            _connection.Close()
        End Sub
    End Class

    Public Class Recordset
        Private ReadOnly _table As DataTable
        Private _row As Integer

        Friend Sub New(ByVal table As DataTable)
            _table = table
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return _row >= _table.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            _row += 1
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Field
            Get
                Return New Field(_table.Rows(_row)(name))
            End Get
        End Property
    End Class

    Public Class Field
        Public ReadOnly Property Value As Object

        Friend Sub New(ByVal value As Object)
            Me.Value = value
        End Sub
    End Class

End Namespace
