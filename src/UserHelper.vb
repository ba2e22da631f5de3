' Checks a Windows user name and password against a domain by asking the Win32 LogonUser function
' for a network logon token, then closing that token straight away.
Imports System.Runtime.InteropServices

Public Class UserHelper
    ' Declare the logon types as constants
    Private Const LOGON32_LOGON_INTERACTIVE As Long = 2
    Private Const LOGON32_LOGON_NETWORK As Long = 3

    ' Declare the logon providers as constants
    Private Const LOGON32_PROVIDER_DEFAULT As Long = 0
    Private Const LOGON32_PROVIDER_WINNT50 As Long = 3
    Private Const LOGON32_PROVIDER_WINNT40 As Long = 2
    Private Const LOGON32_PROVIDER_WINNT35 As Long = 1

    Private Declare Auto Function LogonUser Lib "advapi32.dll" ( _
      ByVal lpszUsername As [String], _
      ByVal lpszDomain As [String], _
      ByVal lpszPassword As [String], _
      ByVal dwLogonType As Integer, _
      ByVal dwLogonProvider As Integer, _
      ByRef phToken As IntPtr) As Boolean

    Private Declare Auto Function CloseHandle Lib "kernel32.dll" (ByVal handle As IntPtr) As Boolean

    ''' <summary>
    ''' Returns True only when LogonUser accepts the credentials; no impersonation takes place,
    ''' because the token is closed before returning.
    ''' </summary>
    Public Function ValidateLogin(Username As String, Password As String, Domain As String) As Boolean
        ' Initialize tokens
        Dim pExistingTokenHandle As New IntPtr(0)

        ' Call LogonUser to authentication the username and password
        Dim bImpersonated As Boolean = LogonUser(Username, _
                                               Domain, _
                                               Password, _
                                               LOGON32_LOGON_NETWORK, _
                                               LOGON32_PROVIDER_DEFAULT, _
                                               pExistingTokenHandle)


        ' On success the token handle is closed here so it is not leaked.
        If bImpersonated Then CloseHandle(pExistingTokenHandle) : Return True
        Return False

    End Function

End Class
