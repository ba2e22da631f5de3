' Wraps one ADO.NET data reader for SQL Server, ODBC or OLE DB behind a single set of members, so
' callers can read query results without knowing the provider. SetCommonDataReader turns a numeric
' connection type into a provider name, asks DbManager for the matching reader and stores it.
' Every other member then switches on that stored name and forwards to that reader. Any type not
' mapped to SQL or ODBC is served by the OLE DB branch. GetValue turns each column into text, with
' special handling for nulls, GUIDs, binary columns and optional en-US numbers.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OleDb


Public Class GenericDataReader
    ''' <summary>
    ''' Application state handed to each DbManager this class creates.
    ''' </summary>
    Dim _Application As System.Web.HttpApplicationState = Nothing    
    ''' <summary>
    ''' When true, GetValue formats Double, Single and Decimal columns with the en-US culture. For
    ''' example, 1234.5 becomes "1234.5" even when the current culture would write "1234,5".
    ''' </summary>
    Public bUseUSNumberFormatting As Boolean = False
    ''' <summary>
    ''' Copied onto the DbManager before the reader is created, so it must be set before
    ''' SetCommonDataReader is called.
    ''' </summary>
    Public sCommandTimeout As String = ""
    
    ''' <summary>
    ''' Holds "SQL", "ODBC", "OLEDB" or "" after SetCommonDataReader runs. Every other member
    ''' branches on it, and anything other than "SQL" or "ODBC" selects the OLE DB reader.
    ''' </summary>
    Private _sProvider As String    
    
    ''' <summary>
    ''' SetCommonDataReader assigns only the field that matches _sProvider; the other two are not
    ''' touched.
    ''' </summary>
    Private _drSql As SqlDataReader
    Private _drOdbc As OdbcDataReader
    Private _drOledb As OleDbDataReader   
    
    Public Sub New (ByRef oApp As HttpApplicationState)        
        _Application = oApp
    End Sub
    
    ''' <summary>
    ''' Maps 1 to OLE DB, 3 to SQL Server and 4 to ODBC. Any other number, for example 2, yields "",
    ''' which the Case Else branches treat as OLE DB.
    ''' </summary>
    Private Function GetProvider (ByVal iConnectionType As Integer) As String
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
    ''' Must be called before any other member. The connection type arrives as text and goes through
    ''' CInt, so non-numeric text throws before any reader is opened.
    ''' </summary>
    Public Sub SetCommonDataReader(ByVal sSql As String, ByVal sConnection As String, ByVal iConnectionType As String)                        
        
        _sProvider = GetProvider(CInt(iConnectionType))
                
        ' A new DbManager is created for each call, and the timeout is copied onto it before the
        ' reader is requested.
        Dim dbManager As New DbManager(_Application)
        dbManager.sCommandTimeout = sCommandTimeout
        
        
        Select Case _sProvider
        
            Case "SQL"
                
                _drSql = dbManager.GetSqlDataReader(sSql, sConnection)                
                                     
            Case "ODBC"
                                
                _drOdbc = dbManager.GetOdbcDataReader(sSql, sConnection)                                

            ' Covers both "OLEDB" and the empty name returned for unmapped connection types.
            Case else
            
                _drOledb = dbManager.GetOleDbDataReader(sSql, sConnection)                
                
        End Select
        
    End Sub    
    
    ''' <summary>
    ''' Closes only the reader selected by _sProvider. If SetCommonDataReader was never called, the
    ''' Case Else branch reaches an unassigned OLE DB reader.
    ''' </summary>
    Public Sub [Close] ()
        
        Select Case _sProvider
            
            Case "SQL"
                
                _drSql.Close()
                                     
            Case "ODBC"
                
                _drOdbc.Close()
                                                  
            Case else
                
                _drOledb.Close()
                
        End Select
        
    End Sub
    
    ''' <summary>
    ''' Moves to the next result set of a batched query. It returns False when there is none, and
    ''' rows must then be read again with Read.
    ''' </summary>
    Public Function NextResult () As Boolean
        
        Select Case _sProvider
        
            Case "SQL"
                Return _drSql.NextResult()
                                     
            Case "ODBC"
                
                Return _drOdbc.NextResult()
                                 
            Case else
                
                Return _drOledb.NextResult()
                
        End Select
        
    End Function
    
    Public Function HasRows () As Boolean
        
        Select Case _sProvider
            
            Case "SQL"
                Return _drSql.HasRows
                                     
            Case "ODBC"
                
                Return _drOdbc.HasRows                
                                                 
            Case else
                
                Return _drOledb.HasRows
                
        End Select        
        
    End Function
    
    ''' <summary>
    ''' Column count of the current result set, taken from whichever reader _sProvider selects.
    ''' </summary>
    Public Readonly Property FieldCount As Integer
        Get
            Select Case _sProvider
            
                Case "SQL"
                    Return _drSql.FieldCount                                       
                    
                Case "ODBC"
                
                    Return _drOdbc.FieldCount
                    
                Case else
                                        
                    Return _drOledb.FieldCount
                
            End Select        
            
        End Get
    End Property

    ''' <summary>
    ''' Advances to the next row. Column accessors such as GetValue and GetBytes read the row
    ''' reached by the last call that returned True.
    ''' </summary>
    Public Function Read () As Boolean
        
        Select Case _sProvider
        
            Case "SQL"
                Return _drSql.Read()
                                             
            Case "ODBC"
                Return _drOdbc.Read()
                                
            Case else            
                Return _drOledb.Read()
            
        End Select        
    
    End Function   

    ''' <summary>
    ''' Forwards to the provider's GetBytes, copying up to length bytes from the column, starting at
    ''' dataIndex, into buffer at bufferIndex. It returns the number of bytes copied.
    ''' </summary>
    Public Function GetBytes (ByRef ordinal As Integer, _
                                    ByRef dataIndex As Long, _
                                    ByRef buffer As Byte(), _
                                    ByRef bufferIndex As Integer, _
                                    ByRef length As Integer) As Long

        Select Case _sProvider
            
            Case "SQL"

                Return _drSql.GetBytes(ordinal, dataIndex, buffer, bufferIndex, length)
                
            Case "ODBC"
                Return _drOdbc.GetBytes(ordinal, dataIndex, buffer, bufferIndex, length)                                                        
                
            Case else            

                Return _drOledb.GetBytes(ordinal, dataIndex, buffer, bufferIndex, length)

        End Select        

    End Function
    
    ''' <summary>
    ''' Returns only the rows of the provider's schema table, one row describing each column of the
    ''' current result.
    ''' </summary>
    Public Function GetSchemaTable () As DataRowCollection

        Select Case _sProvider
            
            Case "SQL"

                Return _drSql.GetSchemaTable().Rows
                
            Case "ODBC"
                Return _drOdbc.GetSchemaTable().Rows
                
            Case else            
    
                Return _drOledb.GetSchemaTable().Rows

        End Select        

    End Function      


    ''' <summary>
    ''' Returns the provider value without conversion, so a null column comes back as DBNull rather
    ''' than "".
    ''' </summary>
    Public Function GetRawValue (ByVal i As Integer) As Object

        Select Case _sProvider
            
            Case "SQL"

                Return _drSql.GetValue(i)
                
            Case "ODBC"
                
                Return _drOdbc.GetValue(i)
                
            Case else            
    
                Return _drOledb.GetValue(i)

        End Select        

    End Function
        
    ''' <summary>
    ''' Uses the provider's typed accessor, so the column must hold a date value and must not be
    ''' null.
    ''' </summary>
    Public Function GetDateTime (ByVal i As Integer) As DateTime

        Select Case _sProvider
            
            Case "SQL"

                Return _drSql.GetDateTime(i)
                
            Case "ODBC"
                
                Return _drOdbc.GetDateTime(i)
                
            Case else            
    
                Return _drOledb.GetDateTime(i)

        End Select

    End Function   
                                                            
    ''' <summary>
    ''' Converts column i of the current row to text. Null becomes "". With bUseUSNumberFormatting
    ''' set, floating and decimal columns use en-US. GUIDs use their standard text form, and binary
    ''' columns return the fixed text "[Binary Data]" instead of their bytes. Everything else goes
    ''' through VB string concatenation.
    ''' </summary>
    Public Function GetValue (ByVal i As Integer) As String

        Select Case _sProvider
            
            Case "SQL"

                If IsDBNull(_drSql.GetValue(i)) Then
                    Return ""
                Else
                    
                    ' Only Double, Single and Decimal columns return inside this block; every
                    ' other type falls through to the checks below.
                    If bUseUSNumberFormatting Then
                    
                        Dim sType As String = _drSql.GetFieldType(i).ToString
                        
                        ' Single and Double each keep their own precision.
                        If sType = "System.Double" OrElse sType = "System.Single" Then
                            Return Convert.ToString(_drSql.GetValue(i), System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))
                                                        
                        ElseIf sType = "System.Decimal" Then
                        
                            ' Decimal formatting with an empty format string keeps the stored
                            ' scale, so 12.50 is returned as "12.50".
                            Return _drSql.GetDecimal(i).ToString("", System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))
                                                                                
                        End If
                        
                     End If
                     
                    ' The field type is compared by its full .NET type name, so "System.Byte[]"
                    ' identifies binary columns.
                    Dim sTypeValue as String = 	_drSql.GetFieldType(i).ToString
                                
                    if sTypeValue = "System.Guid" Then
                        Return _drSql.GetValue(i).ToString
                    
                    ElseIf sTypeValue = "System.Byte[]" Then	                        
                        Return "[Binary Data]"                            
                                            
                    Else					                                            
                        ' Concatenation with "" converts through VB string conversion in the
                        ' current culture. For example, with the flag off, 1234.5 may come back as
                        ' "1234,5".
                        Return _drSql.GetValue(i) & ""
                        
                    End If
                   
                End If

                
            Case "ODBC"
                
                If IsDBNull(_drOdbc.GetValue(i)) Then
                    Return ""
                Else
                    
                    If bUseUSNumberFormatting Then
                    
                        Dim sType As String = _drOdbc.GetFieldType(i).ToString
                        
                        If sType = "System.Double" OrElse sType = "System.Single" Then
                            Return Convert.ToString(_drOdbc.GetValue(i), System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))
                                                        
                        ElseIf sType = "System.Decimal" Then
                        
                            Return _drOdbc.GetDecimal(i).ToString("", System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))
                                                                                
                        End If                     
                        
                    End If  
                    
                    Dim sTypeValue as String = 	_drOdbc.GetFieldType(i).ToString
                                
                    if sTypeValue = "System.Guid" Then
                        
                        ' Converts the Guid to its standard hyphenated text.
                        Return _drOdbc.GetValue(i).ToString
                    
                    ElseIf sTypeValue = "System.Byte[]" Then	                        
                        
                        ' Binary Data
                        Return "[Binary Data]"                            
                                            
                    Else					                    
                        
                        Return _drOdbc.GetValue(i) & ""
                        
                    End If
                
                End If                
                
            ' Same steps as the SQL and ODBC branches, plus an explicit Boolean case that exists
            ' only here.
            Case Else            
    
                If IsDBNull(_drOledb.GetValue(i)) Then
                    Return ""
                Else
                    
                    If bUseUSNumberFormatting Then
                    
                        Dim sType As String = _drOledb.GetFieldType(i).ToString
                        
                        If sType = "System.Double" OrElse sType = "System.Single" Then
                            Return Convert.ToString(_drOledb.GetValue(i), System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))
                                                        
                        ElseIf sType = "System.Decimal" Then
                        
                            Return _drOledb.GetDecimal(i).ToString("", System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))
                                                                                
                        End If
                        
                     End If
                     
                    Dim sTypeValue as String = 	_drOledb.GetFieldType(i).ToString
                                
                    if sTypeValue = "System.Guid" Then
                        Return _drOledb.GetValue(i).ToString
                    
                    ElseIf sTypeValue = "System.Byte[]" Then	                        
                        Return "[Binary Data]"                            
                                            
                    ElseIf sTypeValue = "System.Boolean" Then	                        
                        
                        ' Boolean columns read through GetBoolean map to the fixed words "True" or
                        ' "False".
                        Return IIf(_drOledb.GetBoolean(i), "True", "False")                          
                            
                    Else					                                           
                        Return _drOledb.GetValue(i) & ""
                        
                    End If
                
                End If
                
        End Select       
   
    End Function
    
    ''' <summary>
    ''' Reads the raw value to test for DBNull, so column i must exist in the current row.
    ''' </summary>
    Public Function IsColumnDbNull (ByVal i As Integer) As Boolean

        Select Case _sProvider
        
            Case "SQL"
                Return IsDBNull(_drSql.GetValue(i))
                
            Case "ODBC"
                
                Return IsDbNull(_drOdbc.GetValue(i))
                
            Case Else
            
                Return IsDBNull(_drOledb.GetValue(i))
                
        End Select
                
    End Function  
    
    ''' <summary>
    ''' Resolves a column name to the zero-based index taken by GetValue, GetRawValue, GetDateTime,
    ''' GetBytes and IsColumnDbNull.
    ''' </summary>
    Public Function GetOrdinal (ByVal sColumn As String) As Integer

        Select Case _sProvider
            
            Case "SQL"
                Return _drSql.GetOrdinal(sColumn)
                
            Case "ODBC"
                Return _drOdbc.GetOrdinal(sColumn)
                
            Case Else
                Return _drOledb.GetOrdinal(sColumn)
                
        End Select
        
    End Function      

End Class
