''' <summary>
''' Base page that the application's report pages can inherit for shared markup and request-handling
''' helpers. Pages use it to check the session for a logged-in user and optionally send visitors to
''' the login page with a return path. It also builds a horizontal divider, tests a value against a
''' comma list and makes a URL-safe file name. WriteFrameError reports an error from inside a frame
''' to the hosting page.
''' </summary>
Public Class RpBase
    Inherits System.Web.UI.Page

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function GetDivider() As String
        GetDivider = "<div style='PADDING-TOP: 4px'></DIV>" & vbCrLf & _
                 "<div style='PADDING-RIGHT: 0px;	BORDER-TOP: buttonshadow 1px solid;	PADDING-LEFT: 0px;" & _
                 "PADDING-BOTTOM: 0px; WIDTH: 100%;	PADDING-TOP: 0px'>" & vbCrLf & _
                 "<div style='BORDER-TOP: buttonhighlight 1px solid; width:100%'></div>" & vbCrLf & _
                 "</div>"
    End Function

    ''' <summary>
    ''' Matches whole items exactly and case-sensitively without trimming, so "b" is not found in
    ''' "a, b".
    ''' </summary>
    Public Function CheckOr(ByVal sValue As String, ByVal sList As String) As Boolean
        Dim aryList() As String = sList.Split(",")
        Dim i As Integer
        For i = 0 To aryList.Length - 1
            If aryList(i) = sValue Then
                Return True
            End If
        Next
        Return False
    End Function


    Private Function GetCookie(ByVal sKey As String) As String
        If Not IsNothing(Request.Cookies(sKey)) Then
            Return Request.Cookies(sKey).Value
        End If
        Return ""
    End Function


    Public Sub RestoreSession(Optional ByVal bRedirectOnFailure As Boolean = False, Optional ByVal bCanBePublic As Boolean = False)
        ' Expires = 0 keeps browsers from reusing a cached copy of the page.
        Response.Expires = 0
        If Trim(Session("UserId")) <> "" Then
            Exit Sub
        End If
        ' Without the redirect flag, a missing user id simply returns and the page runs on.
        If bRedirectOnFailure Then
            Response.Redirect("../login.aspx?redirect=" & Request.ServerVariables("SCRIPT_NAME"))
        End If
    End Sub

    Public Function PadFileName(ByVal sReportName As String) As String
        ' Spaces become underscores before URL encoding, e.g. "Q1 Sales" gives "Q1_Sales".
        PadFileName = Server.UrlEncode(Trim(Replace(sReportName, " ", "_")))
    End Function

    Protected Sub WriteFrameError(ByVal sError As String)
        Response.Write("<html><head>" & vbCrLf)
        Response.Write("<script>" & vbCrLf)
        ' The textarea carries the encoded error text to the parent frame's FrameLoaded handler
        ' when the page loads.
        Response.Write("function OnLoad(){if (parent.FrameLoaded){parent.FrameLoaded(form1.txtError.value)}}" & vbCrLf)
        Response.Write("</script>" & vbCrLf)
        Response.Write("</head><body onload='OnLoad()'>" & vbCrLf)
        Response.Write("<form name=form1>" & vbCrLf)
        Response.Write("<textarea name=txtError>" & Server.HtmlEncode(sError) & "</textarea>" & vbCrLf)
        Response.Write("</form>" & vbCrLf)
        Response.Write("<body><html>" & vbCrLf)
        ' Ending the response stops the rest of the page from running or writing output.
        Response.End()
    End Sub

End Class
