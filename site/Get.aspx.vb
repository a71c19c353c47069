' Returns one value from an INI file inside the deploy share to a caller holding a valid client
' certificate. Posted fields are collected first. The call is refused if an identity field is
' empty or too few fields were posted, and then Cert_IsValid judges the request against
' SystemName. The requested file name is joined to Deploy_Share, resolved to a full path, and must
' still start with Deploy_Share before Get_Ini is called. A lookup error falls back to the posted
' DefaultValue.
Imports System.IO
Imports System.Web
Imports System.Web.Hosting

Partial Public Class GetPrivateProfileString
    Inherits SOLMEREN
    Implements System.Web.SessionState.IRequiresSessionState

    Private Sub GetPrivateProfileString_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim aDomainName As String = ""
        Dim aSystemName As String = ""
        Dim aUserName As String = ""
        Dim aIniFileName As String = ""
        Dim aAppName As String = ""
        Dim aKeyName As String = ""
        Dim aDefaultValue As String = ""


        Dim aKEYS() As String

        Log("connections", Request.UserHostAddress, "", "Get .Ini file request")
        Log("getprivateprofilestring", Request.UserHostAddress, "", "Get .Ini file request")

        aKEYS = Request.Form.AllKeys()
        For i As Integer = 0 To aKEYS.Length - 1
            Select Case aKEYS(i)
                Case "DomainName"
                    aDomainName = Request.Form(aKEYS(i))
                Case "SystemName"
                    aSystemName = Request.Form(aKEYS(i))
                Case "UserName"
                    aUserName = Request.Form(aKEYS(i))
                Case "IniFileName"
                    ' The posted name is appended to Deploy_Share unchanged, so ".." segments
                    ' remain until GetFullPath resolves them below.
                    aIniFileName = Deploy_Share & Request.Form(aKEYS(i))
                Case "AppName"
                    aAppName = Request.Form(aKEYS(i))
                Case "KeyName"
                    aKeyName = Request.Form(aKEYS(i))
                Case "DefaultValue"
                    aDefaultValue = Request.Form(aKEYS(i))
            End Select
        Next

        ' At least seven posted keys are required, the number of fields read above, and
        ' unrecognised keys count toward that total as well. This path ends the response with an
        ' empty body.
        If aDomainName = "" Or aSystemName = "" Or aUserName = "" Or aKEYS.Length < 7 Then
            Log("getprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "403.7 - Missing or empty parameters in call")
            Response.Flush()
            Response.End()
            Exit Sub
        End If

        Dim aValidation As String = ""

        ' The certificate is judged before the path is examined, and aValidation is logged as the
        ' reason for a refusal.
        If Not Cert_IsValid(Request, aSystemName, aValidation) Then
            Log("getprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Because: " & aValidation)
            Log("getprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Host   : " & Request.UserHostAddress)
            Log("getprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Cert   : " & Request.ClientCertificate.Subject)
            Log("getprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "Not allowed " & aValidation)
            Response.Write("405 Not allowed")
            Response.Flush()
            Response.End()
            Exit Sub
        End If

        Dim aFullIniFileName As String = ""
        Try
            ' Resolving collapses ".." segments. For example, with a share of D:\Deploy\, the name
            ' D:\Deploy\..\secret.ini becomes D:\secret.ini and fails the prefix test. If
            ' resolving throws, the emptied name is what gets tested.
            aFullIniFileName = Path.GetFullPath(aIniFileName)
        Catch ex As Exception
            aFullIniFileName = ""
        End Try

        ' The prefix test ignores case because both sides are upper-cased.
        If Not aFullIniFileName.ToUpper.StartsWith(Deploy_Share.ToUpper) Then
            Log("getprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "Not allowed outside deploy share")
            Response.Write("405 Not allowed")
            Response.Flush()
            Response.End()
            Exit Sub
        End If

        Try
            ' Get_Ini receives the unresolved name, which the prefix test has shown resolves
            ' inside the share.
            Response.Write(Get_Ini(aAppName, aKeyName, aDefaultValue, aIniFileName))
        Catch ex As Exception
            ' On a lookup exception the caller still gets the posted default, and the error is
            ' logged.
            Response.Write(aDefaultValue)
            Log("getprivateprofilestring", Request.UserHostAddress, Request.ClientCertificate.Subject, "Error: " & ex.Message)
        End Try
        Response.Flush()
        Response.End()

    End Sub


End Class
