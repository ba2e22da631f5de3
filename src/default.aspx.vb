''' <summary>
''' Sends every request for this page straight on to the login page.
''' </summary>
Public Class _default
	Inherits System.Web.UI.Page

	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Response.Redirect("login.aspx")
	End Sub
End Class
