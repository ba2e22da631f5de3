Imports System.ComponentModel
Imports System.Web
Imports System.Web.SessionState
Imports System.Data.SqlClient
Imports System.IO
Public Class [Global]
	Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "
	Public Sub New()
		MyBase.New()
		'This call is required by the Component Designer.
		InitializeComponent()
	End Sub

	'NOTE: The following procedure is required by the Component Designer
	'It can be modified using the Component Designer.
	'Do not modify it using the code editor.
	Private components As System.ComponentModel.IContainer
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		components = New System.ComponentModel.Container()
	End Sub
#End Region

	Public Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when the application is started
		Call SetConnectionString()
	End Sub

	Public Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when the session is started
		Call SetConnectionString()
	End Sub

	Public Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
		' Fires at the beginning of each request
	End Sub

	Public Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
		' Fires upon attempting to authenticate the use
	End Sub

	Public Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when an error occurs
	End Sub

	Public Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when the session ends
	End Sub

	Public Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when the application ends
	End Sub

	Private Sub SetConnectionString()
		If Application("connectionString") <> "" Then Exit Sub

		' first attempt to get the connection string in web.config
		Dim sConnString As String = System.Configuration.ConfigurationManager.AppSettings("connectionString")
		If sConnString <> "" Then
			Application("connectionString") = sConnString
		Else
			' try to read the connect.udl file
			Application("connectionString") = GetConnectionString()
		End If
		If Application("connectionString") = "" Then
			Exit Sub
		End If

		Try
			Dim conn As New System.Data.OleDb.OleDbConnection(Application("connectionString"))
			conn.Open()
			conn.Close()
		Catch ex As Exception
			Application("connectionString") = ""
		End Try

	End Sub

	Private Function GetConnectionString() As String
		Dim sFileName As String = Server.MapPath("connect.udl")
		If Not File.Exists(sFileName) Then
			sFileName = Server.MapPath("../connect.udl")
			If Not File.Exists(sFileName) Then
				sFileName = Server.MapPath("/connect.udl")
				If Not File.Exists(sFileName) Then
					sFileName = Server.MapPath("../../connect.udl")
					If Not File.Exists(sFileName) Then
						Err.Raise(100, "global.asa", "The connect.udl file cannot be found in this virtual directory.  Please make sure that the virtual directory is created using IIS admin.")
						Return ""
					End If
				End If
			End If
		End If
		Try
			Dim sr As StreamReader = New StreamReader(sFileName)
			Dim s As String = sr.ReadLine
			Dim bGetNext As Boolean = False
			Dim sConn As String = ""
			While Not s Is Nothing
				If bGetNext Then
					sConn = s
					Exit While
				End If
				If Left(s, 1) = ";" Then
					bGetNext = True
				End If
				s = sr.ReadLine
			End While
			sr.Close()
			Return sConn
		Catch ex As Exception
			Return ""
		End Try

	End Function

End Class
