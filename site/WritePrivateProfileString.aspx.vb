' Lets a client with a valid certificate set one key in an INI file under its own status folder on
' Deploy_Share. Load collects the target file, section, key and value from the form, prefixing the
' posted file name with Deploy_Share. It checks the parameters and the certificate, then asks
' IsInStatusFolder whether the resolved path lies inside Deploy_Share\Status\SystemName. Only then
' does Put_Ini write the value. The reply is 0 on success, 1 on failure, or 405 Not allowed when
' the certificate or path check fails.
Imports System.Reflection
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Management
Imports System.DirectoryServices.ActiveDirectory
Imports System.Net.NetworkInformation
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Ionic.Zip
Imports System.Text.Encoding
Imports System.Security
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Profile

Partial Public Class WritePrivateProfileString
    Inherits SOLMEREN


    Private Sub WritePrivateProfileString_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim DomainName As String = ""
        Dim INIFileName As String
        Dim SystemName As String = ""
        Dim AppName As String
        Dim KeyName As String
        Dim TheValue As String
        Dim UserName As String = ""
        Dim Formkeys As String()

        ' Logging before any check means rejected requests are recorded too.
        Log("writeprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "")
        Log("connections", Request.UserHostAddress, Request.ClientCertificate.Subject, "Write .Ini file request")
        INIFileName = ""
        AppName = ""
        KeyName = ""
        TheValue = ""

        Formkeys = Request.Form.AllKeys

        For index As Integer = 0 To Formkeys.Length - 1
            Select Case Formkeys(index)
                Case "DomainName"
                    DomainName = Request.Form(Formkeys(index))
                Case "SystemName"
                    SystemName = Request.Form(Formkeys(index))
                Case "UserName"
                    UserName = Request.Form(Formkeys(index))
                Case "IniFileName"
                    ' The posted name is appended directly to Deploy_Share with no separator
                    ' added, for example a posted \Status\PC1\User_a.ini.
                    INIFileName = Deploy_Share & Request.Form(Formkeys(index))
                Case "AppName"
                    AppName = Request.Form(Formkeys(index))
                Case "KeyName"
                    KeyName = Request.Form(Formkeys(index))
                Case "TheValue"
                    TheValue = Request.Form(Formkeys(index))
            End Select
        Next
        ' Seven keys cover the three names plus IniFileName, AppName, KeyName and TheValue; fewer
        ' gives an empty reply. Only the three names are tested for empty text, so AppName,
        ' KeyName or TheValue may arrive as empty strings.
        If DomainName = "" Or SystemName = "" Or UserName = "" Or Formkeys.Length < 7 Then
            Log("writeprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "403.7 - Missing or empty parameters in call")
            Response.Flush()
            Response.End()
            Exit Sub
        End If
        Dim Reason As String = ""
        ' Reason goes only into the log lines; the client sees just 405 Not Allowed.
        If Certificates.Cert_IsValid(Request, SystemName, Reason) = False Then
            Log("writeprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Because: " & Reason)
            Log("writeprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Host   : " & Request.UserHostAddress)
            Log("writeprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Cert   : " & Request.ClientCertificate.Subject)
            Log("writeprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "Not allowed " & Reason)
            Response.Write("405 Not Allowed")
            Response.Flush()
            Response.End()
            Exit Sub
        End If
        ' Runs after Cert_IsValid has accepted the request for this SystemName. A request without
        ' IniFileName keeps an empty name, GetFullPath throws inside the check, and the write is
        ' refused. This refusal is not logged.
        If IsInStatusFolder(INIFileName, SystemName) = False Then
            Response.Write("405 Not allowed")
            Response.Flush()
            Response.End()
            Exit Sub
        End If
        Try
            ' A False from Put_Ini and any exception both give 1, so the client only learns
            ' success or failure while the detail goes to the log.
            If Put_Ini(AppName, KeyName, TheValue, INIFileName) = True Then
                Response.Write("0")
                Log("writeprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "OK writing " & INIFileName)
            Else
                Response.Write("1")
                Log("writeprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "Error writing " & INIFileName)
            End If
        Catch ex As Exception
            Response.Write("1")
            Log("writeprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "Error writing " & INIFileName & " " & ex.Message)
        End Try
        Response.Flush()
        Response.End()
        Exit Sub


    End Sub

    ''' <summary>
    ''' Returns True only when the fully resolved path starts with the resolved Status folder plus
    ''' SystemName and a separator, compared without case. Any exception while resolving, such as an
    ''' empty or malformed name, gives False. Example: "\Status\PC1\..\PC2\a.ini" resolves under PC2
    ''' and is refused for PC1.
    ''' </summary>
    Private Function IsInStatusFolder(ByVal FileName As String, ByVal SystemName As String) As Boolean
        Try
            ' GetFullPath normalizes the share path, and the trailing separator after SystemName
            ' keeps PC1 from also matching a sibling folder such as PC10.
            Dim StatusPrefix As String = Path.GetFullPath(Deploy_Share & "\Status\") & SystemName & Path.DirectorySeparatorChar
            Return Path.GetFullPath(FileName).StartsWith(StatusPrefix, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The CType cast throws if Context.Profile is not a DefaultProfile.
    ''' </summary>
    Protected ReadOnly Property Profile() As DefaultProfile
        Get
            Return CType(Me.Context.Profile, DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As HttpApplication
        Get
            Return Context.ApplicationInstance
        End Get
    End Property

End Class
