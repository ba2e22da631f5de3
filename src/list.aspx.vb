Imports System.Xml
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text
''' <summary>
''' Builds the navigation tree's HTML from list.xml, which sits beside the page. Page_Load stores
''' the "page" query value and then calls GetTree. GetTree hands each top-level root/item element to
''' SetItemText, which recurses through children/item and appends nested div markup to one shared
''' StringBuilder. The page-wide counter iItem numbers items in document order, which keeps each
''' item's btnN, divN and lN ids in step. When an item's link matches the requested page, its number
''' is stored in iSelectedItem and, for a leaf, the link is shown in red.
''' </summary>
Public Class list
    Inherits RpBase
    ''' <summary>
    ''' iSelectedItem is a string holding the matched item's number, and it stays unset when no page
    ''' was requested or no link matches.
    ''' </summary>
    Public iSelectedItem, sTreeText As String

    ''' <summary>
    ''' One counter is shared by the whole recursion and is incremented before any markup is
    ''' written, so the first item is numbered 1.
    ''' </summary>
    Dim iItem As Long = 0
    Dim sRequestedPage As String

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

        ' This is read before GetTree because SetItemText compares every link against it.
        sRequestedPage = Request.QueryString("page")

        sTreeText = GetTree()
    End Sub

    Protected Function GetTree() As String
        Dim oDoc As XmlDocument
        Dim oNodes As XmlNodeList
        Dim i As Long
        Dim sXmlFile As String
        Dim sb As StringBuilder


        sb = New StringBuilder
        'Read XML file.
        sXmlFile = Server.MapPath("list.xml")
        oDoc = New XmlDocument
        oDoc.Load(sXmlFile)

        ' Only top-level items are selected here, and nested ones are reached through
        ' children/item in SetItemText.
        oNodes = oDoc.SelectNodes("root/item")

        For i = 0 To oNodes.Count - 1
            SetItemText(oNodes(CInt(i)), sb)
        Next

        Return sb.ToString
    End Function

    Private Sub SetItemText(ByRef oNode As System.Xml.XmlElement, ByRef sb As StringBuilder)
        Dim sName As String
        Dim sLink As String
        Dim bChildren As Boolean
        Dim oChildren As XmlNodeList
        Dim i As Long
        Dim sStyle As String

        sName = GetXmlNodeText(oNode, "name")
        sLink = GetXmlNodeText(oNode, "link")

        oChildren = oNode.SelectNodes("children/item")
        ' The match check below runs for parents too, so iSelectedItem can name a parent, but the
        ' red style only appears in the leaf markup.
        bChildren = oChildren.Count > 0

        iItem = iItem + 1

        sStyle = ""
        If (sRequestedPage <> "") Then
            ' The comparison ignores case and surrounding spaces, so page=" Home.aspx" matches the
            ' link "home.aspx".
            If Trim(LCase(sRequestedPage)) = Trim(LCase(sLink)) Then
                sStyle = " style='color:red' "
                iSelectedItem = iItem
            End If
        End If

        If bChildren Then
            sb.Append("<div class=MyLink ONCLICK='ToggleDisplay(" & iItem & ");'><img src=""../images/plus.gif"" WIDTH=12 HEIGHT=10 ID='btn" & iItem & "'> " & sName & "</div>" & vbNewLine)
        Else
            sb.Append("<div class=MyLink><IMG SRC=""../images/plus0.gif"" WIDTH=12 HEIGHT=10><a id='l" & iItem & "' " & sStyle & " onclick=""SelectNode(this)"" href=""" & sLink & """> " & sName & "</a></div>" & vbNewLine)
        End If


        If bChildren Then
            ' Children start hidden, and the recursion uses the following numbers, so a parent
            ' numbered 3 with two leaf children gives div3 holding items 4 and 5.
            sb.Append("<div style='display:none; margin-left:15px' id='div" & iItem & "'>" & vbNewLine)
            For i = 0 To oChildren.Count - 1
                SetItemText(oChildren(CInt(i)), sb)
            Next i
            sb.Append("</div>" & vbNewLine)
        End If
    End Sub

   
    ''' <summary>
    ''' A missing child element yields an empty string, so an item with no name or link renders
    ''' blank text or an empty href.
    ''' </summary>
    Private Function GetXmlNodeText(ByRef oElement As System.Xml.XmlElement, ByVal sXPath As String) As String
        Dim oNode As System.Xml.XmlNode

        oNode = oElement.SelectSingleNode(sXPath)
        If Not oNode Is Nothing Then
            Return oNode.InnerText
        Else
            Return ""
        End If

    End Function
End Class
