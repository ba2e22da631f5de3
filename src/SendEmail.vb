' Sends an HTML email by trying up to three mail mechanisms in turn and returning an error text to
' the caller. Callers set the public server, credential and attachment fields, then call
' EmailMessage, which checks its arguments and tries System.Net.Mail first, then the CDO.Message
' COM object, then CDONTS.NewMail, each reading the same shared fields. The .NET path can attach
' string contents, a file path or a list, while both COM paths attach only the file path.
Imports System.IO
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Web

Public Class SendEmail

    Private Application As HttpApplicationState

    ''' <summary>
    ''' Path of a file to attach; this is the only attachment source the CDO and CDONTS fallbacks
    ''' use.
    ''' </summary>
    Public sFilePath As String
    ''' <summary>
    ''' HTML text sent as a generated .htm attachment by the .NET path; it takes precedence over
    ''' sFilePath and oAttachments.
    ''' </summary>
    Public sFileContents As String

    'email properties
    Public sSmtpServer As String
    ''' <summary>
    ''' Kept as text; the .NET path converts it with CInt, so a non-numeric value makes that path
    ''' throw and the fallbacks run.
    ''' </summary>
    Public sPortNumber As String
    Public sUser As String
    Public sPassword As String
    Public bEnableSsl As Boolean = False
    ''' <summary>
    ''' True by default, so unless sPickupDir is set the .NET path hands mail to the IIS pickup
    ''' folder rather than connecting to sSmtpServer.
    ''' </summary>
    Public bPickupDirectory As Boolean = True
    Public sPickupDir As String = ""

    Public sUnsubscribeUrl As String
    Public sUrl As String
    Public sComments As String
    Public sReportName As String
    Public sReportType As String
    Public sReportHTML As String
    Public sStylePage As String
    Public sStyleThemeId As String
    Public sAppURL As String

    Public sToUserName As String
    Public sToFirstName As String
    Public sToLastName As String
    Public sFromUserName As String
    Public sFromFirstName As String
    Public sFromLastName As String


    ''' <summary>
    ''' Must hold Attachment objects; read by the .NET path only when neither sFileContents nor
    ''' sFilePath is set.
    ''' </summary>
    Public oAttachments As New ArrayList

    Private _sEmailTitle As String
    Private _sEmailText As String


    Public Sub New()
        ' HttpContext.Current is only set while an ASP.NET request is being handled, so
        ' constructing this outside a request throws here.
        Application = HttpContext.Current.Application

    End Sub

    Public Function GetEmailTitle() As String

        Return SetTemplateVars(_sEmailTitle, False)
    End Function

    Public Function GetEmailBody() As String


        Return SetTemplateVars(_sEmailText, True)

    End Function


    Private Function SetTemplateVars(sText As String, bSetBody As Boolean) As String

        ' The text comes back unchanged, so bSetBody has no effect on the result.
        Return sText

    End Function

    ''' <summary>
    ''' Returns an empty string on success or an error message otherwise; a blank or whitespace-only
    ''' sender, recipient or body is reported before any send attempt, while a blank title is
    ''' allowed.
    ''' </summary>
    Public Function EmailMessage(sTitle As String, sFromEmail As String, sToEmail As String, sBody As String) As String
        Dim sError As String = ""

        If Trim(sFromEmail) = "" Then
            Return "From Email is blank: " & sFromEmail
        End If
        If Trim(sToEmail) = "" Then
            Return "To Email is blank: " & sToEmail
        End If
        If Trim(sBody) = "" Then
            Return "Body is blank: " & sBody
        End If

        'the dot net mail objects are not very forgiving
        'Try various things to get an email out

        Try
            EmailMessageNET(sTitle, sFromEmail, sToEmail, sBody)
        Catch ex As Exception
            sError = ex.Message
        End Try

        ' CDO runs only if the .NET send threw, and CDONTS only if CDO also threw; a fallback that
        ' succeeds clears sError, so the caller sees success.
        Dim sCdoError As String = ""
        If Not sError = "" Then
            Try
                EmailMessageCDO(sTitle, sFromEmail, sToEmail, sBody)
                sError = ""
            Catch ex As Exception
                sCdoError = ex.Message
            End Try
        End If

        If Not sCdoError = "" Then
            Try

                EmailMessageCDONT(sTitle, sFromEmail, sToEmail, sBody)
                sError = ""
            Catch ex As Exception

            End Try
        End If
        ' When all three fail, the .NET exception message is returned; the CDO message only
        ' decides whether CDONTS runs, and CDONTS errors are dropped.
        Return sError
    End Function

    Private Sub EmailMessageCDO(sTitle As String, sFromEmail As String, sToEmail As String, sBody As String)
        Dim cMessage = CreateObject("CDO.Message")

        With cMessage
            .From = sFromEmail
            .Subject = sTitle
            .To = sToEmail
            .HtmlBody = sBody

            'add any attachments
            If Not sFilePath = "" Then
                .AddAttachment(sFilePath)
            End If
        End With

        'we will only configure when required
        If Not sSmtpServer = "" Then

            'Use SMTP
            cMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/sendusing") = 2
            'SMTP server
            cMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserver") = sSmtpServer
            ' With no port given, 25, the standard SMTP port, is used.
            If Not sPortNumber = "" Then
                cMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = sPortNumber
            Else
                cMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = 25
            End If

            If Not sUser = "" Then
                cMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/sendusername") = sUser
                cMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/sendpassword") = sPassword
            End If
            If bEnableSsl Then
                cMessage.Configuration.Fields.Item("http://schemas.microsoft.com/cdo/configuration/smtpusessl") = "true"
            End If
            ' Update commits the field changes above to the configuration before Send uses it.
            cMessage.Configuration.Fields.Update()
        End If

        cMessage.Send()
    End Sub

    Private Sub EmailMessageCDONT(sTitle As String, sFromEmail As String, sToEmail As String, sBody As String)
        'This next option was added with requirements to support Windows 2003 server
        'From what I understand there is an option in IIS security that can fix the problem
        'This different method added just in case

        'Use an SMTP server specified in the Internet Information Services via IIS manager.
        Dim cMessage = CreateObject("CDONTS.NewMail")
        With cMessage
            .BodyFormat = 0
            .MailFormat = 0 '0 = CdoMailFormatMime
            .Subject = sTitle
            .From = sFromEmail
            .To = sToEmail

            .Body = sBody

            If Not sFilePath = "" Then
                .AttachFile(sFilePath)
            End If

        End With

        cMessage.Send()
    End Sub

    Private Sub EmailMessageNET(sTitle As String, sFromEmail As String, sToEmail As String, sBody As String)

        ' MailAddress throws on a malformed address, which EmailMessage catches to move on to CDO.
        Dim eMessage As New MailMessage(New MailAddress(sFromEmail), New MailAddress(sToEmail))

        Dim eClient As SmtpClient

        If Not sSmtpServer = "" Then
            eClient = New SmtpClient(sSmtpServer)
        Else
            eClient = New SmtpClient("localhost")
        End If

        If Not sUser = "" Then
            eClient.Credentials = New Net.NetworkCredential(sUser, sPassword)
        End If

        If bEnableSsl Then
            eClient.EnableSsl = True
        End If


        ' An explicit pickup folder wins over bPickupDirectory; with either pickup method the
        ' message is written out as a file instead of being sent over the network.
        If Not sPickupDir = "" Then
            eClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory
            eClient.PickupDirectoryLocation = sPickupDir
        Else
            If bPickupDirectory Then
                eClient.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.PickupDirectoryFromIis
            End If
        End If
        If Not sPortNumber = "" Then
            eClient.Port = CInt(sPortNumber)
        End If

        eMessage.IsBodyHtml = True
        eMessage.Subject = sTitle
        eMessage.Body = sBody


        ' Only one attachment source is used, checked in this order: sFileContents, then
        ' sFilePath, then oAttachments.
        If Not sFileContents = "" Then
            ' only attach something if we dont have to 'download'

            'Add the attachment
            Dim ct As ContentType = New ContentType
            ct.MediaType = MediaTypeNames.Text.Html

            'This Rename is for an invalid end of file issue with Thunderbird
            'Thunderbird wants extension and name the same eg. donutreport.htm
            'Or as a second option dont include .htm in the report name as this file is renamed from the download anyway

            Dim data = Attachment.CreateAttachmentFromString(sFileContents, ct)
            ' For example, sReportName "sales" gives an attachment named sales.htm.
            data.Name = sReportName & ".htm"
            eMessage.Attachments.Add(data)

        ElseIf Not sFilePath = "" Then

            Dim data As Attachment = New Attachment(sFilePath)

            eMessage.Attachments.Add(data)

        ElseIf oAttachments.Count > 0 Then

            For n As Integer = 0 To oAttachments.Count - 1
                ' Each item is cast to Attachment, so an item of any other type throws and the
                ' send falls back to CDO.
                Dim data As Attachment = oAttachments(n)
                eMessage.Attachments.Add(data)
            Next

        End If

        Try
            eClient.Send(eMessage)
        Finally
            ' Disposing the message also disposes its attachments, including those taken from
            ' oAttachments; the Finally runs even when Send throws.
            eMessage.Dispose()
            eClient.Dispose()
        End Try


    End Sub


End Class
