' Returns the newest UTC last-write time among six INI files under Deploy_Share\Schedule and the
' calling system's status files whose names start with USER_. The Load handler reads the three
' identifying form fields and rejects incomplete posts and invalid client certificates. It then
' folds each file's timestamp into LatestMod by keeping the larger value. The reply is one line in
' yyyy-MM-dd HH:mm:ss form with no other output.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Principal
Imports System.Xml.Serialization
Imports System.Web
Imports System.Web.Profile

Partial Public Class LatestNewsUTC
    Inherits SOLMEREN
    Private Sub LatestNewUTC_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim DomainName As String = ""
        Dim LastMod As DateTime
        Dim FormKeys As String()
        ' Starts at the Date default of 0001-01-01 00:00:00, so any file time read replaces it;
        ' that default is what gets sent if nothing is read.
        Dim LatestMod As DateTime
        Dim Reason As String
        Dim SystemName As String = ""
        Dim TheUserName As String = ""

        ' Logging before any check means rejected requests are recorded too.
        Log("connections", Request.UserHostAddress, Request.ClientCertificate.Subject, "Status time request")
        Log("LatestNewsUTC", Request.UserHostAddress, Request.ClientCertificate.Subject, "Status time request")
        FormKeys = Request.Form.AllKeys
        For index As Integer = 0 To FormKeys.Length - 1
            Select Case FormKeys(index)
                Case "DomainName"
                    DomainName = Request.Form(FormKeys(index))
                Case "SystemName"
                    SystemName = Request.Form(FormKeys(index))
                Case "UserName"
                    TheUserName = Request.Form(FormKeys(index))
            End Select
        Next

        ' Three keys are the minimum for the three names; a rejected request gets an empty reply,
        ' and the reason goes only to the log.
        If DomainName = "" Or SystemName = "" Or TheUserName = "" Or FormKeys.Length < 3 Then
            Log("LatestNewsUTC", Request.UserHostAddress, Request.ClientCertificate.Subject, "403.7 - Missing or empty parameters in call")
            Response.Flush()
            Response.End()
            Exit Sub
        End If

        ' The system name is ok
        ' Check the client certificate
        Reason = ""
        ' Reason is used only in the log lines; the client sees just 405 Not allowed.
        If Certificates.Cert_IsValid(Request, SystemName, Reason) = False Then
            Log("latestnewsutc", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Because: " & Reason)
            Log("latestnewsutc", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Host   : " & Request.UserHostAddress)
            Log("latestnewsutc", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Cert   : " & Request.ClientCertificate.Subject)
            Log("latestnewsutc", Request.UserHostAddress, Request.ClientCertificate.Subject, "Not allowed " & Reason)
            Response.Write("405 Not allowed")
            Response.Flush()
            Response.End()
            Exit Sub
        End If
        Try
            ' GetLastWriteTimeUtc returns 1601-01-01 00:00:00 UTC for a missing file instead of
            ' throwing, and that value still exceeds the starting value.
            LastMod = File.GetLastWriteTimeUtc(Deploy_Share & "\Schedule\System.ini")
            If LastMod > LatestMod Then LatestMod = LastMod
            LastMod = File.GetLastWriteTimeUtc(Deploy_Share & "\Schedule\User.Ini")
            If LastMod > LatestMod Then LatestMod = LastMod
            LastMod = File.GetLastWriteTimeUtc(Deploy_Share & "\Schedule\BlackList.Ini")
            If LastMod > LatestMod Then LatestMod = LastMod
            LastMod = File.GetLastWriteTimeUtc(Deploy_Share & "\Schedule\BlackList_User.Ini")
            If LastMod > LatestMod Then LatestMod = LastMod
            LastMod = File.GetLastWriteTimeUtc(Deploy_Share & "\Schedule\System_Agent_Properties.Ini")
            If LastMod > LatestMod Then LatestMod = LastMod
            LastMod = File.GetLastWriteTimeUtc(Deploy_Share & "\Schedule\User_Agent_Properties.Ini")
            If LastMod > LatestMod Then LatestMod = LastMod

            ' SystemName becomes part of the folder path; if that folder does not exist, GetFiles
            ' throws and the catch reports the newest time found so far.
            Dim INIFilesDirInfo As New DirectoryInfo(Deploy_Share & "\Status\" & SystemName & "\")
            Dim UserINIFiles As FileInfo() = INIFilesDirInfo.GetFiles()
            For Each UserINIFile As FileInfo In UserINIFiles

                ' The name is upper-cased before the prefix test, so user_a.ini and USER_A.INI
                ' both count, while other status files are ignored.
                If UserINIFile.Name.ToUpper.StartsWith("USER_") Then
                    LastMod = File.GetLastWriteTimeUtc(UserINIFile.FullName)
                    If LastMod > LatestMod Then LatestMod = LastMod
                End If
            Next
            Response.Write(LatestMod.ToString("yyyy-MM-dd HH:mm:ss"))
        Catch ex As Exception
            ' Sends the same format, so a failure after the six schedule files were read still
            ' returns their newest time rather than error text.
            Response.Write(LatestMod.ToString("yyyy-MM-dd HH:mm:ss"))
        End Try

        Response.Flush()
        Response.End()
    End Sub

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
