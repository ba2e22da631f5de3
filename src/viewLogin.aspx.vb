Imports System.Text

''' <summary>
''' Page_Load fills oSelected and sSelected first. GetAvailable then lists only the roles missing
''' from oSelected, so it depends on Page_Load having run.
''' </summary>
Public Class viewLogin
    Inherits DbAdminBase

#Region "Variables"
    ''' <summary>
    ''' sUser is the login name from the query string; when it is empty, every lookup below returns
    ''' nothing.
    ''' </summary>
    Public sUser As String = ""
    ''' <summary>
    ''' sSelected accumulates the option HTML for the roles the login already holds.
    ''' </summary>
    Public sSelected As String = ""
    ''' <summary>
    ''' oSelected is the set of role names held by the login, shared between the SetSelected_* and
    ''' GetAvailable_* methods.
    ''' </summary>
    Private oSelected As New Hashtable
    ''' <summary>
    ''' oServerRoleDesc maps a SQL Server role name to its description.
    ''' </summary>
    Private oServerRoleDesc As New Hashtable
#End Region

#Region "Page_Load"
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(False, True)
        sUser = Request.QueryString("login")
        sConnectionId = Request.QueryString.Item("connectionId")
        SetConnection()
        UpdateConnectionStringDb()

        ' Any sDbName starting with "SQL", such as "SQL2005", takes the SQL Server path.
        If Left(sDbName, 3) = "SQL" Then
            SetSelected_SqlServer()
        ElseIf sDbName = "ORA" Then
            SetSelected_ORA()
        End If
    End Sub
#End Region

#Region "Set Available and Selected"
    Private Sub SetSelected_ORA()
        If sUser = "" Then
            Exit Sub
        End If

        Dim oManager As New DbManager(Application)
        ' The login is embedded after PadQuotes, and the query returns every role granted to that
        ' grantee.
        Dim sSql As String = "select GRANTED_ROLE from dba_role_privs where GRANTEE = '" & oManager.PadQuotes(sUser) & "'"
        Dim oTable As DataTable = oManager.GetTable(sSql, sConnectionString, iConnectionType)

        ' With no grants, sSelected stays empty and GetAvailable_ORA will list every role.
        If oTable.Rows.Count = 0 Then
            Return
        End If

        Dim oView As New DataView(oTable)

        Dim i As Long
        Dim sRole As String

        For i = 0 To oView.Count - 1
            ' Appending "" turns a DBNull value into an empty string.
            sRole = oView(i).Item("GRANTED_ROLE") & ""

            If Not oSelected.ContainsKey(sRole) Then
                oSelected.Add(sRole, True)
            End If
            sSelected &= "<option value=""" & sRole & """>" & sRole & "</option>" & vbCrLf
        Next i

        oTable.Dispose()
        oView.Dispose()
    End Sub

    Private Sub SetSelected_SqlServer()
        If sUser = "" Then
            Exit Sub
        End If

        ' Descriptions are loaded first so that option text can show a role's description instead
        ' of its name.
        SetServerRoleDesc()

        Dim sSql As String

        ' sp_helpsrvrolemember returns members of all server roles, so the loop keeps only rows
        ' whose MemberName equals sUser.
        sSql = "exec sp_helpsrvrolemember"
        Dim oManager As New DbManager(Application)
        Dim oTable As DataTable = oManager.GetTable(sSql, sConnectionString, iConnectionType)

        If oTable.Rows.Count = 0 Then
            Return
        End If

        Dim oView As New DataView(oTable)
        ' Sorting by MemberName and then ServerRole emits the login's roles in role-name order.
        oView.Sort = "MemberName, ServerRole"

        Dim i As Long
        Dim sMemberName As String
        Dim sServerRole As String
        Dim sRole As String

        For i = 0 To oView.Count - 1
            sMemberName = oView(i).Item("MemberName") & ""
            If sMemberName = sUser Then
                sServerRole = oView(i).Item("ServerRole") & ""

                ' Each role is emitted once. The option value is the role name, and the text is
                ' its description when one is known, otherwise the role name.
                If Not oSelected.ContainsKey(sServerRole) Then
                    oSelected.Add(sServerRole, True)
                    sRole = sServerRole

                    If oServerRoleDesc.ContainsKey(sServerRole) Then
                        sRole = oServerRoleDesc(sServerRole)
                    End If
                    sSelected &= "<option value=""" & sServerRole & """>" & sRole & "</option>" & vbCrLf
                End If
            End If

        Next i
        oTable.Dispose()
        oView.Dispose()
    End Sub

    ''' <summary>
    ''' The sUser and vendor checks are repeated here, so calling this method from elsewhere is a
    ''' no-op for an empty login or a non-SQL vendor. If a role appears twice, the first description
    ''' wins.
    ''' </summary>
    Private Sub SetServerRoleDesc()
        Dim bSkip As Boolean
        If sUser <> "" AndAlso Left(sDbName, 3) = "SQL" Then
            bSkip = False
        Else
            bSkip = True
        End If

        If bSkip Then
            Return
        End If

        Dim sSql As String = "exec sp_helpsrvrole"
        Dim oManager As New DbManager(Application)
        Dim oTable As DataTable = oManager.GetTable(sSql, sConnectionString, iConnectionType)

        Dim i As Long
        Dim sRole As String
        Dim sDesc As String

        For i = 0 To oTable.Rows.Count - 1
            sRole = oTable.Rows(i).Item("ServerRole") & ""
            sDesc = oTable.Rows(i).Item("Description") & ""
            If Not oServerRoleDesc.ContainsKey(sRole) Then
                oServerRoleDesc.Add(sRole, sDesc)
            End If
        Next i

        oTable.Dispose()
    End Sub

    ''' <summary>
    ''' Dispatches on the same vendor test as Page_Load and returns "" for an empty login or any
    ''' other vendor.
    ''' </summary>
    Public Function GetAvailable() As String
        If sUser = "" Then
            Return ""
        End If

        If Left(sDbName, 3) = "SQL" Then
            Return GetAvailable_SQL()
        ElseIf sDbName = "ORA" Then
            Return GetAvailable_ORA()
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Lists every DBA_ROLES role not already in oSelected, in the order the query returns them.
    ''' </summary>
    Public Function GetAvailable_ORA() As String
        Dim sSql As String = "select ROLE from DBA_ROLES"
        Dim oManager As New DbManager(Application)
        Dim oTable As DataTable = oManager.GetTable(sSql, sConnectionString, iConnectionType)

        If oTable.Rows.Count = 0 Then
            Return ""
        End If

        Dim sAvail As String = ""
        Dim i As Long
        Dim sRole As String

        For i = 0 To oTable.Rows.Count - 1
            sRole = oTable.Rows(i).Item("ROLE") & ""

            If Not oSelected.ContainsKey(sRole) Then
                sAvail &= "<option value=""" & sRole & """>" & sRole & "</option>" & vbCrLf
            End If
        Next i
        oTable.Dispose()
        Return sAvail
    End Function

    ''' <summary>
    ''' Lists server roles sorted by description, skipping roles already in oSelected. The option
    ''' value is the role name, and the text is the description.
    ''' </summary>
    Public Function GetAvailable_SQL() As String
        Dim sSql As String
        Dim oManager As DbManager

        sSql = "exec sp_helpsrvrole"
        oManager = New DbManager(Application)
        Dim oTable As DataTable = oManager.GetTable(sSql, sConnectionString, iConnectionType)

        If oTable.Rows.Count = 0 Then
            Return ""
        End If

        Dim sAvail As String = ""
        Dim oView As New DataView(oTable)
        oView.Sort = "Description"

        Dim i As Long
        Dim sDesc As String
        Dim sRole As String
        For i = 0 To oView.Count - 1
            sRole = oView(i).Item("ServerRole") & ""
            sDesc = oView(i).Item("Description") & ""

            If Not oSelected.ContainsKey(sRole) Then
                sAvail &= "<option value=""" & sRole & """>" & sDesc & "</option>" & vbCrLf
            End If
        Next i

        oTable.Dispose()
        oView.Dispose()
        Return sAvail
    End Function
#End Region

#Region "GetData"
    Protected Function GetDatabaseSelect() As String
        Dim oManager As New DbManager(Application)
        Dim sSql As String

        ' The login's default database is read first so that the matching option can be marked
        ' selected.
        sSql = "SELECT dbname FROM master.dbo.syslogins where name='" & oManager.PadQuotes(sUser) & "'"
        Dim sDefaultDb As String = oManager.GetSingleSqlValue(sSql, sConnectionString, iConnectionType)

        Dim oBuffer As New StringBuilder
        ' Read From The db Table:
        sSql = "sp_databases"

        Dim oReader As New GenericDataReader(Application)
        oReader.SetCommonDataReader(sSql, sConnectionString, iConnectionType)

        ' When sp_databases returns no rows, the list holds only the default database, marked
        ' selected.
        If Not oReader.HasRows Then
            oReader.Close()
            oBuffer.Append("<option selected value='" + sDefaultDb + "'>" + sDefaultDb + "</option>" + ControlChars.CrLf)
        Else
            Dim sValue As String

            Do While oReader.Read()
                sValue = oReader.GetValue(oReader.GetOrdinal("DATABASE_NAME"))

                ' Names are compared after trimming, so padded values still match the default
                ' database.
                If Trim(sValue) = Trim(sDefaultDb) Then
                    oBuffer.Append("<option selected value='" + sValue + "'>" + sValue + "</option>" + ControlChars.CrLf)
                Else
                    oBuffer.Append("<option value='" + sValue + "'>" + sValue + "</option>" + ControlChars.CrLf)
                End If
            Loop
            oReader.Close()

        End If
        Return oBuffer.ToString
    End Function

    Protected Function GetLanguageSelect() As String
        Dim oManager As New DbManager(Application)
        Dim sSql As String

        sSql = "SELECT [language] FROM master.dbo.syslogins where name='" & oManager.PadQuotes(sUser) & "'"
        ' The login's current language is passed as the second argument to GetSelect along with
        ' the full syslanguages list.
        Dim sLanguage As String = oManager.GetSingleSqlValue(sSql, sConnectionString, iConnectionType)
        sSql = "select name, alias from master.dbo.syslanguages order by name"

        Return oManager.GetSelect(sSql, sLanguage, sConnectionString, iConnectionType)
    End Function

#End Region
End Class
