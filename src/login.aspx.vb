''' <summary>
''' Signs a user in against the AppUser table once the database is reachable and set up. Page_Load
''' stops with setup instructions when application state holds no connection string. CheckDatabase
''' then runs tables.sql batch by batch if AppUser cannot be queried. When the login button was
''' posted, Login finds the user by name and compares the decrypted stored password with the one
''' typed. On success, LoginWithDr copies the user row into session and logs the attempt, and the
''' page redirects to the design page. On failure, sMsg is set and a failed attempt is logged.
''' </summary>
Public Class login
    Inherits RpBase
    Public sMsg As String


#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Put user code to initialize the page here
        Response.Expires = 0

        ' Response.End stops the page here, so nothing below runs without a connection string, and
        ' the session is abandoned first.
        If Application("connectionString") = "" Then
            Response.Write("<p>The application cannot connect to the SQL Server DBAdmin database.  Please:</p>")
            Response.Write("<ol>")
            Response.Write("<li>Open SQL Server Management Studio and create DBAdmin database.</li>")
            Response.Write("<li>Double click " & Server.MapPath("connect.udl") & ",  enter database information, click 'Test Connection' and click OK.</li>")
            Response.Write("<li>Or edit " & Server.MapPath("Web.config") & " configuration/appSettings/add[@key=""connectionString""]/@value and enter the connection string.</li>")
            Response.Write("</ol>")
            Session.Abandon()
            Response.End()
        End If

        ' This runs on every load, including a plain first visit.
        CheckDatabase()

        Dim sUserName As String
        Dim sPassword As String

        sUserName = Request.Form("txtUserName")
        sPassword = Request.Form("txtPassword")

        ' Only a posted btnLogin triggers a login. The result is ignored because Login either
        ' redirects or sets sMsg itself.
        If Not (Request.Form("btnLogin") = "") Then
            If Not Login(sUserName, sPassword, False, True) Then
                'Nothing to do.
            End If
        End If
    End Sub

    Private Sub CheckDatabase()
        If Not IsDatabaseSetup() Then
            CreateDatabase()
        End If

        ' This second check runs after the create attempt, and if AppUser still cannot be read,
        ' the page ends with manual instructions.
        If Not IsDatabaseSetup() Then
            Response.Write("<p>Please open SQL Server Management Studio and run " & Server.MapPath("tables.sql") & " against the SQL Server DBAdmin database.<p>")
            Response.End()
        End If

    End Sub

    ''' <summary>
    ''' The result is true only when the count of successful attempts comes back as the string "0".
    ''' </summary>
    Public Function IsFirstLogin() As Boolean
        Dim sSql As String
        Dim sResult As String

        sSql = "select COUNT(*) from LoginAttempt where Success = 1"

        sResult = New Helper(Application).GetSingleSqlValue(sSql)

        Return sResult = "0"

    End Function


    Private Function IsDatabaseSetup() As Boolean
        Dim sResult As String
        Dim sSql As String
        Dim e As Exception

        ' Only a thrown error counts as not set up, such as a missing AppUser table, so an empty
        ' table still returns True.
        Try
            sSql = "select top 1 * from AppUser"
            sResult = New Helper(Application).GetSingleSqlValue(sSql)
            Return True
        Catch e
            Return False
        End Try
    End Function

    Private Sub CreateDatabase()
        'Read database creation file, break into sql statement, and run against database.
        Dim sFile As String
        Dim e As Exception
        Dim oReader As IO.StreamReader
        Dim sLine As String
        Dim sCmd As String

        sFile = Server.MapPath("tables.sql")
        If Not IO.File.Exists(sFile) Then
            Response.Write("Cannot find file: " & sFile)
            Response.End()
        End If

        oReader = New IO.StreamReader(sFile)
        sLine = oReader.ReadLine()
        sCmd = ""
        Dim oHelper As New Helper(Application)
        ' Lines accumulate until a line that is exactly "go", so "GO" or "go " is added to the
        ' batch as text. A failing batch writes its error and the loop continues with the next
        ' batch.
        While Not (sLine Is Nothing)
            'Can cause error.
            If sLine = "go" Then
                If Not (sCmd = "") Then
                    Try
                        oHelper.ExecuteCommand(sCmd)
                    Catch e
                        Response.Write("<p>" & e.Message & ", SQL: " & sCmd & "</p>")
                    End Try
                    sCmd = ""
                End If
            Else
                sCmd = sCmd & sLine & vbCrLf
            End If
            ' After the end-of-file "go" runs the last batch, the next ReadLine returns Nothing
            ' again with sCmd empty, so the loop exits.
            sLine = oReader.ReadLine()
            ' The end of the file closes a last batch that no go line follows.
            If sLine Is Nothing AndAlso sCmd <> "" Then sLine = "go"
        End While

        oReader.Close()
    End Sub

    Private Function Login(ByVal sUserName As String, ByVal sPassword As String, Optional ByVal bAdminOnly As Boolean = False, Optional ByVal bShowMsg As Boolean = True) As Boolean
        Dim oDr As System.Data.OleDb.OleDbDataReader
        Dim oEncrypt As New Encoder
        Dim oHelper As Helper
        Dim sSql As String
        Dim sPasswordStored As String

        oHelper = New Helper(Application)

        sSql = " SELECT u.UserId, u.UserName, u.Password, u.FirstName, u.LastName, u.IsAdmin, u.Email" & _
                " FROM AppUser u" & _
                " WHERE u.UserName = '" & oHelper.PadQuotes(sUserName) & "'"

        ' Page_Load passes False, so any user name can match.
        If bAdminOnly Then
            sSql = sSql & " AND u.IsAdmin=1"
        End If

        oDr = oHelper.GetDataReader(sSql)
        ' Only the first matching row is used. Appending "" turns a null password into an empty
        ' string, and both sides are trimmed so a trailing space in the column does not break the
        ' match.
        If oDr.Read() Then
            'Comes back with trailing space.
            sPasswordStored = oEncrypt.Decrypt(oDr.GetValue(oDr.GetOrdinal("Password")) & "")
            If Trim(sPasswordStored) = Trim(sPassword) Then
                LoginWithDr(oDr, True, True)
                Login = True
                ' Redirect ends the response, so on success the lines below do not run.
                Response.Redirect("DbAdmin/design.aspx")
            Else
                Login = False
                If bShowMsg Then
                    sMsg = "User cannot be logged in."
                End If
            End If
        Else
            Login = False
            If bShowMsg Then
                sMsg = "User cannot be logged in."
            End If
        End If

        oDr.Close()

        ' Failures are logged with the name as typed, even when no such user exists.
        If Not Login Then
            LoginAttempt(sUserName, False)
        End If

    End Function


    Private Sub LoginWithDr(ByRef dr As System.Data.OleDb.OleDbDataReader, Optional ByVal bResetNtUser As Boolean = True, Optional ByVal bPasswordExpirationWarn As Boolean = False)
        ' The password goes into session as it is stored in the row, before decryption.
        Session("Password") = (dr.GetValue(dr.GetOrdinal("Password")) & "")
        Session("UserId") = dr.GetValue(dr.GetOrdinal("UserId")) & ""
        Session("UserName") = dr.GetValue(dr.GetOrdinal("UserName")) & ""
        Session("FirstName") = dr.GetValue(dr.GetOrdinal("FirstName")) & ""
        Session("LastName") = dr.GetValue(dr.GetOrdinal("LastName")) & ""
        Session("Email") = dr.GetValue(dr.GetOrdinal("Email")) & ""
        Session("IsAdmin") = dr.GetBoolean(dr.GetOrdinal("IsAdmin"))

        dr.Close()

        ' The stored spelling of the user name is logged, read back from session, rather than the
        ' typed one.
        LoginAttempt(CStr(Session("UserName")), True)

    End Sub

    Private Sub LoginAttempt(ByVal sUserId As String, ByVal bSuccess As Boolean)
        'Insert this login attempt against the user and date/time stamp.
        Dim oHelper As Helper

        Dim sSql As String
        Dim e As Exception

        oHelper = New Helper(Application)
        ' The name is cut to 50 characters before quoting, the time comes from the database's
        ' GETDATE, and the result is stored as 1 or 0.
        sSql = "INSERT INTO LoginAttempt (Login, LoginTime, IPAddress, Success)" & _
                " VALUES ('" & oHelper.PadQuotes(Left(sUserId, 50)) & "'" & _
                ", GETDATE(), '" & Request.ServerVariables("REMOTE_ADDR") & "', " & IIf(bSuccess, 1, 0) & ")"

        ' Logging errors are swallowed, so a failed insert never interrupts a login or its
        ' redirect.
        Try
            oHelper.ExecuteCommand(sSql)
        Catch e
        End Try
    End Sub

End Class
