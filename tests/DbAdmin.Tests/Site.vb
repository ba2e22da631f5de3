Imports System.Data.Odbc
Imports System.Net
Imports System.Net.Http

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' A browser session against the running site, and direct SQL on the MariaDB server for set-up and checks.
Public Class Site
    Public Const Root As String = "http://127.0.0.1:8080/"
    Public Const Odbc As String = "Driver={MariaDB Unicode};Server=127.0.0.1;User=dbadmin;Password=dbadmin;Option=67108864"
    Public ReadOnly Cookies As New CookieContainer
    Private ReadOnly _client As HttpClient
    Public LastUrl As String

    Public Sub New(Optional ByVal user As String = Nothing, Optional ByVal password As String = Nothing)
        _client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies, .AllowAutoRedirect = True})
        _client.Timeout = TimeSpan.FromMinutes(3)
        If user IsNot Nothing Then
            Post("login.aspx", "txtUserName", user, "txtPassword", password, "btnLogin", "Login")
            Assert.EndsWith("DbAdmin/design.aspx", LastUrl)
        End If
    End Sub

    Public Function [Get](ByVal url As String) As String
        Return Read(_client.GetAsync(Root & url).Result)
    End Function

    ' Posts name/value pairs as a form does; a name may repeat, as a multi-select posts it.
    Public Function Post(ByVal url As String, ParamArray pairs As String()) As String
        Dim fields As New List(Of KeyValuePair(Of String, String))
        For i = 0 To pairs.Length - 1 Step 2
            fields.Add(New KeyValuePair(Of String, String)(pairs(i), pairs(i + 1)))
        Next
        Return Read(_client.PostAsync(Root & url, New FormUrlEncodedContent(fields)).Result)
    End Function

    Public Function Send(ByVal url As String, ByVal content As HttpContent) As HttpResponseMessage
        Return _client.PostAsync(Root & url, content).Result
    End Function

    Private Function Read(ByVal response As HttpResponseMessage) As String
        LastUrl = response.RequestMessage.RequestUri.ToString()
        Return response.Content.ReadAsStringAsync().Result
    End Function

    ' Runs SQL on the server (database optional) and returns the first column of the first row.
    Public Shared Function Sql(ByVal statement As String, Optional ByVal database As String = "") As Object
        Using cn As New OdbcConnection(Odbc & ";Database=" & database)
            cn.Open()
            Return New OdbcCommand(statement, cn).ExecuteScalar()
        End Using
    End Function

    ' A new empty MariaDB database for a test.
    Public Shared Function NewDatabase(ByVal name As String) As String
        Sql("DROP DATABASE IF EXISTS " & name)
        Sql("CREATE DATABASE " & name)
        Return name
    End Function

    ' Adds (or replaces) a connection through the admin page, as an administrator does; returns its id.
    ' Type 4 takes an ODBC string; type 1 the same server as an OLE DB (MSDASQL) string.
    Public Shared Function AddConnection(ByVal name As String, ByVal database As String, Optional ByVal type As Integer = 4) As String
        Dim cs = Odbc & ";Database=" & database
        If type = 1 Then cs = "Provider=MSDASQL;" & cs
        Sql("DELETE FROM Connection WHERE ConnectionName = '" & name & "'", "DBAdmin")
        Call New Site("admin", "admin").Post("admin/connections.aspx", "hdnConnectionId", "", "txtConnectionName", name,
            "selConnectionType", type.ToString(), "selDBName", "MySql", "txtConnectionString", cs, "btnAdd", "Add")
        Return Sql("SELECT ConnectionId FROM Connection WHERE ConnectionName = '" & name & "'", "DBAdmin").ToString()
    End Function

    ' Adds an app user straight to DBAdmin; the stored value is the app's own encryption of "admin".
    Public Shared Function AddAppUser(ByVal userName As String, Optional ByVal isAdmin As Boolean = False) As String
        Sql("DELETE FROM AppUser WHERE UserName = '" & userName & "'", "DBAdmin")
        Sql("INSERT INTO AppUser (UserName, Password, FirstName, LastName, Email, IsAdmin) VALUES ('" & userName &
            "', 'TUGO6O9bIsahrRsgBkoHYw==', 'First', 'Last', '" & userName & "@localhost', " & If(isAdmin, 1, 0) & ")", "DBAdmin")
        Return Sql("SELECT UserId FROM AppUser WHERE UserName = '" & userName & "'", "DBAdmin").ToString()
    End Function
End Class
