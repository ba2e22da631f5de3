''' <summary>
''' Turns HTML posted in hdnExcel into a downloaded .xls file that Excel opens as an HTML workbook,
''' after link and image markup is neutralised.
''' </summary>
Public Class Excel1

    Inherits RpBase

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Expires = 0

        If Not Request.Form("hdnExcel") = "" Then
            ShowExcel(CleanHtml(Request.Form("hdnExcel")))
            ' Response.End keeps the page's own markup out of the downloaded file.
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Replace is case-sensitive here, so only href and "IMG " become xxx. For example, &lt;a
    ''' href='x'&gt; turns into &lt;a xxx='x'&gt;.
    ''' </summary>
    Private Function CleanHtml(ByVal sHtml As String) As String
        sHtml = Replace(sHtml, "href", "xxx")
        sHtml = Replace(sHtml, "IMG ", "xxx")

        Return sHtml

    End Function

    Private Sub ShowExcel(ByVal sHtml As String)

        Dim sName As String = Request.Form("hdnReportName")
        If sName = "" Then
            sName = "Excel"
        End If

        ' Relative image paths become absolute through Session("AppURL"), since the saved file is
        ' opened outside the site.
        sHtml = Replace(sHtml, "src=""../images/", "src=""" & Session("AppURL") & "/images/")

        Response.ContentType = "Application/vnd.excel"
        Response.AddHeader("Content-Disposition", "attachment; filename=" & PadFileName(sName) & ".xls")

        ' The UTF-8 byte order mark, together with the charset meta tag, lets Excel read non-ASCII
        ' text correctly.
        Response.BinaryWrite(System.Text.Encoding.UTF8.GetPreamble())

        Response.Write("<html xmlns:o=""urn:schemas-microsoft-com:office:office"" xmlns:x=""urn:schemas-microsoft-com:office:excel"">")
        Response.Write("<head>")
        Response.Write("<meta http-equiv=""content-type"" content=""text/html; charset=UTF-8"">")
        Response.Write("</head><BODY>")
        Response.Write(sHtml)
        Response.Write("</BODY></HTML>")


    End Sub
 
End Class
