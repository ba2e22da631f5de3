Public Class ConnectionTest
    Inherits RpBase

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim s As String, sConType As String


        s = Request.Form("hdnConnectionString")
        sConType = Request.Form("hdnConnectionType")

        If sConType <> "" And s <> "" Then
            ShowError(s, sConType)
        End If



    End Sub

    Private Sub ShowError(ByVal sConnectionString As String, ByVal sConnectionType As String)
        Dim sError As String

        sError = TestConnection(sConnectionString, sConnectionType)

        Response.Write("<html><head>" & vbCrLf)
        Response.Write("<script>" & vbCrLf)
        Response.Write("function OnLoad(){if (parent.TestComplete){parent.TestComplete(form1.txtError.value)}}" & vbCrLf)
        Response.Write("</script>" & vbCrLf)
        Response.Write("</head><body onload='OnLoad()'>" & vbCrLf)


        Response.Write("<form name=form1>" & vbCrLf)
        Response.Write("<textarea name=txtError>" & Server.HtmlEncode(sError) & "</textarea>" & vbCrLf)
        Response.Write("</form>" & vbCrLf)

        Response.Write("<body><html>" & vbCrLf)
    End Sub

    Private Function GetTextTag(ByVal sTagName As String, ByVal sValue As String) As String
        If sValue = "" Then Return ""
        Return "<" & sTagName & "><![CDATA[" & sValue & "]]></" & sTagName & ">" & vbCrLf
    End Function

    Private Function TestConnection(ByVal sConnectionString As String, ByVal sConnectionType As String) As String
        Try
            Select Case sConnectionType
                Case "3"
                    Dim oConnection As New System.Data.SqlClient.SqlConnection(sConnectionString)
                    oConnection.Open()
                    oConnection.Close()
                Case "4"
                    Dim oConnection As New System.Data.Odbc.OdbcConnection(sConnectionString)
                    oConnection.Open()
                    oConnection.Close()
                Case Else
                    Dim oConnection As New System.Data.OleDb.OleDbConnection(sConnectionString)
                    oConnection.Open()
                    oConnection.Close()
            End Select
        Catch e As Exception
            Return e.Message
        End Try
        Return "1"
    End Function

End Class
