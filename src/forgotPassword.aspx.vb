''' <summary>
''' Takes the posted txtEmail value, looks up AppUser rows with that email, decrypts each stored
''' password and mails the user id and password to the address stored on the row. Page_Load hands
''' the form field to GetPasswordForEmail, which builds one message per matching row and passes it
''' to EmailMessage. EmailMessage reads the mail settings from appSettings and sends through
''' SendEmail. Both methods write status text to the public field sMsg for the page to show. The
''' found or not-found text set after the loop replaces whatever the last send wrote.
''' </summary>
Public Class forgotPassword
	Inherits RpBase
	Private designerPlaceholderDeclaration As System.Object
	Public sMsg As String

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' An expiry of zero marks the response as already expired, so browsers do not reuse a
		' cached copy.
		Response.Expires = 0
		Call GetPasswordForEmail(Request.Form("txtEmail"))
	End Sub

	Private Sub GetPasswordForEmail(ByVal sEmail As String)
		' Blank or whitespace-only input returns before any lookup and leaves sMsg unset.
		If Trim(sEmail) = "" Then Exit Sub
		Dim sHtml As String = ""
		Dim cEncoder As New Encoder
		If sEmail = "" Then
			sMsg = "Please enter your email."
		Else
			Dim dh As New Helper(Application)
			Dim sSql As String = " SELECT Email, UserName, Password, FirstName, LastName FROM AppUser WHERE Email = '" & dh.PadQuotes(sEmail) & "'"
			Dim dr As System.Data.OleDb.OleDbDataReader = dh.GetDataReader(sSql)
			' Each matching row sends its own message, and sHtml keeps only the last body, so a
			' non-empty sHtml after the loop means at least one row matched.
			While dr.Read()
				Dim sUserName As String = dr.GetValue(dr.GetOrdinal("UserName")) & ""
				' sEmail is replaced by the stored address, so both the mail and the later status
				' text use the database value.
				sEmail = dr.GetValue(dr.GetOrdinal("Email")) & ""
				sHtml = "Dear " & dr.GetValue(dr.GetOrdinal("FirstName")) & " " & dr.GetValue(dr.GetOrdinal("LastName")) & ":<br><br>" & vbCrLf & _
				   "Your user Id is: " & sUserName & "<br>" & vbCrLf & _
				   "Your password is: " & cEncoder.Decrypt(dr.GetValue(dr.GetOrdinal("Password")) & "") & "<br>"
				Call EmailMessage("DB Admin - User Information", _
								  System.Configuration.ConfigurationManager.AppSettings("fromEmail"), _
								  sEmail, sHtml)
			End While
			dr.Close()

			' With no matching rows, sHtml stays "" and the status reports the address as entered.
			If sHtml = "" Then
				sMsg = "Email " & sEmail & " cannot be found."
			Else
				sMsg = "Your User id and Password is sent to " & sEmail & "."
			End If
		End If
	End Sub

	Private Sub EmailMessage(ByVal sTitle As String, ByVal sFromEmail As String, ByVal sToEmail As String, ByVal sBody As String)
		Dim oEmail As New SendEmail()
		oEmail.sSmtpServer = System.Configuration.ConfigurationManager.AppSettings("SmtpServer")
		oEmail.sPortNumber = System.Configuration.ConfigurationManager.AppSettings("EmailPortNumber")
		oEmail.sUser = System.Configuration.ConfigurationManager.AppSettings("EmailUser")
		' The EmailPassword setting is stored encrypted, and Decrypt below returns "" for a blank
		' setting without calling Encoder.
		oEmail.sPassword = Decrypt(System.Configuration.ConfigurationManager.AppSettings("EmailPassword"))
		' Both flags are set only when the setting string equals "True".
		oEmail.bEnableSsl = (System.Configuration.ConfigurationManager.AppSettings("EmailSSL") = "True")
		oEmail.bPickupDirectory = (System.Configuration.ConfigurationManager.AppSettings("PickupDirectory") = "True")
		oEmail.sPickupDir = System.Configuration.ConfigurationManager.AppSettings("SmtpPickupDir")
		sMsg = oEmail.EmailMessage(sTitle, sFromEmail, sToEmail, sBody)
	End Sub

	Private Function Decrypt(ByVal sValue As String) As String
		If Trim(sValue) = "" Then Return ""
		Dim cEncoder As Encoder = New Encoder
		Return cEncoder.Decrypt(sValue)
	End Function
End Class
