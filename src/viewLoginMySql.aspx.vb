''' <summary>
''' Shows and updates the global MySQL privilege flags of one login named in the query string. Both
''' Save_MySql and GetTable_MySql use the same fourteen privilege names. Each rendered checkbox is
''' named chk plus the privilege, which is the form field Save_MySql reads back. If reading
''' mysql.user throws, bDbAccess becomes false and the checkboxes come from
''' INFORMATION_SCHEMA.SCHEMA_PRIVILEGES instead.
''' </summary>
Public Class viewLogin_MySql
    Inherits DbAdminBase

#Region "Variables"
    Public sUser As String = ""
    Public sSelected As String = ""
    ''' <summary>
    ''' bDbAccess stays true unless the query on mysql.user throws.
    ''' </summary>
    Public bDbAccess As Boolean = True
#End Region

#Region "Page_Load"
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RestoreSession(False, True)
        sUser = Request.QueryString("login")
        sConnectionId = Request.QueryString.Item("connectionId")
        SetConnection()
        UpdateConnectionStringDb()

        ' Any non-empty btnUpdate value in the posted form triggers a save.
        If Request.Form("btnUpdate") <> "" Then
            Save_MySql()
        End If
    End Sub
#End Region

#Region "Set Available and Selected"
    Private Sub Save_MySql()
        If sUser = "" Then
            Exit Sub
        End If

        Dim oManager As New DbManager(Application)
        Dim i As Integer
        Dim sSql As String = ""
        Dim sPriv As String
        Dim sVal As String
        Dim sCols As String = "Select,Insert,Update,Delete,Create,Drop,Reload,Shutdown,Process,File,Grant,References,Index,Alter"
        Dim aryCol As String() = sCols.Split(",")

        ' Every privilege is written, so an unchecked box resets that privilege to 'N'. For
        ' example, if only chkSelect is posted, the SET list becomes "Select_priv = 'Y',
        ' Insert_priv = 'N', …" through Alter_priv.
        For i = 0 To aryCol.Length - 1
            sPriv = Trim(aryCol(i))
            sVal = IIf(Request.Form("chk" & sPriv) <> "", "Y", "N")

            If sSql <> "" Then
                sSql &= ", "
            End If
            sSql &= sPriv & "_priv = '" & sVal & "'"
        Next i

        ' The WHERE clause matches on User only, so every row for that login is updated, whatever
        ' its host.
        sSql = "update mysql.user set " & sSql & _
             " where User = '" & oManager.PadQuotes(sUser) & "'"
        oManager.ExecuteCommand(sSql, iConnectionType, sConnectionString)
    End Sub

    Protected Sub GetTable_MySql()
        ' this has lots of privileges, but just show perms useful for alter
        If sUser = "" Then
            Exit Sub
        End If

        Dim oManager As New DbManager(Application)
        Dim sSql As String
        Dim sCols As String
        Dim aryCol As String()
        Dim i As Integer
        Dim sPriv As String
        Dim oTable As DataTable

        sSql = "select Select_priv, Insert_priv, Update_priv, Delete_priv, Create_priv, Drop_priv, Reload_priv, " & _
         "Shutdown_priv, Process_priv, File_priv, Grant_priv, " & _
         "References_priv, Index_priv, Alter_priv " & _
         "from mysql.user " & _
         " where User = '" & oManager.PadQuotes(sUser) & "'"

        oTable = Nothing
        Try
            oTable = oManager.GetTable(sSql, sConnectionString, iConnectionType)
        Catch ex As Exception
            bDbAccess = False
        End Try

        ' If mysql.user was read but has no row for the login, nothing at all is rendered.
        If bDbAccess Then
            If oTable.Rows.Count = 0 Then
                Exit Sub
            End If
        Else
            ' The fallback matches grantees of the form 'login'@ followed by any host.
            sSql = "select PRIVILEGE_TYPE from INFORMATION_SCHEMA.SCHEMA_PRIVILEGES " & _
             " where GRANTEE like '''" & oManager.PadQuotes(sUser) & "''@%'"
            oTable = oManager.GetTable(sSql, sConnectionString, iConnectionType)
        End If

        Response.Write("<table border=0 cellspacing=1>")
        sCols = "Select,Insert,Update,Delete,Create,Drop,Reload,Shutdown,Process,File,Grant,References,Index,Alter"

        aryCol = sCols.Split(",")
        Dim bGranted As Boolean

        For i = 0 To aryCol.Length - 1
            sPriv = aryCol(i)
            Response.Write("<tr>")
            If bDbAccess Then
                ' Only the first returned row is shown, so with several host rows only one host's
                ' flags appear.
                Response.Write("<td align=center>" & GetCheckbox(sPriv, oTable.Rows(0).Item(sPriv & "_priv") & "") & "</td>" & vbCrLf)
            Else
                ' In fallback mode, a box is checked when any row's PRIVILEGE_TYPE equals the
                ' upper-cased name, for example "SELECT".
                bGranted = oTable.Select("PRIVILEGE_TYPE = '" & UCase(Trim(sPriv)) & "'").Length > 0
                Response.Write("<td align=center>" & GetCheckboxByFlag(sPriv, bGranted) & "</td>" & vbCrLf)
            End If
            Response.Write("<td><label for=chk" & sPriv & ">" & sPriv & "</label></td>" & vbCrLf)

            Response.Write("</tr>" & vbCrLf)
        Next i
        Response.Write("</table>")
    End Sub
#End Region

#Region "GetCheckbox"
    ''' <summary>
    ''' The box is checked only for an exact "Y"; any other value, including an empty one, leaves it
    ''' unchecked.
    ''' </summary>
    Private Function GetCheckbox(ByVal sType As String, ByVal s As String) As String
        Return "<input name='chk" & sType & "' id='chk" & sType & "' type=checkbox value='Y'" & _
             IIf(s = "Y", " checked ", "") & ">"
    End Function

    Private Function GetCheckboxByFlag(ByVal sType As String, ByVal bChecked As Boolean) As String
        Return "<input name='chk" & sType & "' id='chk" & sType & "' type=checkbox value='Y'" & _
             IIf(bChecked, " checked ", "") & ">"
    End Function
#End Region
End Class
