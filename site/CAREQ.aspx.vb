' Hands the root certificate whose subject is "CN=SOLMEREN-Deploy Root" from the local machine's
' Root store to a caller as a .cer download. The Load handler runs a chain of gates in order: port
' 4444 or a local request, a Windows-authenticated caller, an HTTPS connection, a logon identity
' matching the posted DomainName and SystemName, and nonblank DomainName, SystemName and PassWord
' fields. Each failed gate inside the Try writes a 403 text, logs to "Errors" and returns. Only
' after every gate passes is the store searched and the certificate streamed.
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Web.Hosting

Partial Public Class CAREQ
    Inherits SOLMEREN
    Implements System.Web.SessionState.IRequiresSessionState

    Private Sub CAREQ_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Not binds more loosely than "=", so this reads "port is not 4444 and the request is not
        ' local". Any request on 4444 passes, and so does a local request on any port.
        If Not Request.Url.Port = 4444 And Not Request.IsLocal Then
            Response.Write("405 Not Allowed")
            Response.Flush()
            Response.End()
            Exit Sub
        End If

        Dim aGotCARoot As Boolean = False
        Dim aCertificate As X509Certificate2 = Nothing
        Dim aDomainName As String = ""
        Dim aSystemName As String = ""
        Dim aXMLString As String = ""
        Dim aKEYS() As String
        Dim aUserName As String = ""

        Dim aPassword As String = ""

        ' Only the four known field names are kept and other keys are ignored. A missing field
        ' leaves its variable as "", which the gates below reject.
        aKEYS = Request.Form.AllKeys()
        For i As Integer = 0 To aKEYS.Length - 1
            Select Case aKEYS(i)
                Case "DomainName"
                    aDomainName = Request.Form(aKEYS(i))
                Case "SystemName"
                    aSystemName = Request.Form(aKEYS(i))
                Case "UserName"
                    aUserName = Request.Form(aKEYS(i))
                Case "PassWord"
                    aPassword = Request.Form(aKEYS(i))
            End Select
        Next
        ' Both entries are written before any gate, so rejected calls are recorded too, with the
        ' posted names as sent.
        Log("Certificate", Request.UserHostAddress, "", "CA request, Domain: " & aDomainName & " SystemName: " & aSystemName)
        Log("connections", Request.UserHostAddress, "", "CA request, Domain: " & aDomainName & " SystemName: " & aSystemName)
        Try

            If Not Request.IsAuthenticated Then
                Response.Write("403 - Not Authenticated")
                Response.Flush()
                ' SuppressContent plus CompleteRequest ends the request without the thread abort
                ' of Response.End, so control comes back here and Exit Sub is what skips the
                ' remaining steps; the Finally block still runs afterwards.
                Response.SuppressContent = True
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Log("Errors", Request.UserHostAddress, "", "403 - Not authenticated " & aSystemName)
                Exit Sub
            End If

            If Not Request.IsSecureConnection Then
                Response.Write("403 - Secure connection required")
                Response.Flush()
                Response.SuppressContent = True
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Log("Errors", Request.UserHostAddress, "", "403 - Secure connection required " & aSystemName)
                Exit Sub
            End If

            ' The match is case-insensitive and ignores a trailing "$", so a machine account such as
            ' "CORP\PC01$" matches "CORP" and "PC01". A local request naming this server itself is
            ' also accepted.
            If Not Request.LogonUserIdentity.Name.ToUpper().TrimEnd("$"c) = aDomainName.ToUpper() + "\" + aSystemName.ToUpper _
                And Not (Request.IsLocal And aSystemName.ToUpper = System.Environment.MachineName.ToUpper) Then
                Response.Write("403 - Requested SystemName do not match your identity: " & Request.LogonUserIdentity.Name & " <> " & aSystemName)
                Response.Flush()
                Response.SuppressContent = True
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Log("Errors", Request.UserHostAddress, "", "403 - Requested SystemName do not match your identity: " & Request.LogonUserIdentity.Name & " <> " & aSystemName)
                Exit Sub
            End If

            ' Trim makes whitespace-only values count as empty. PassWord is only tested for being
            ' nonblank and is not read anywhere else in this handler.
            If aDomainName.Trim = "" Or aSystemName.Trim = "" Or aPassword.Trim = "" Then
                Response.Write("403 - Requested SystemName do not match your identity: " & Request.LogonUserIdentity.Name & " <> " & aSystemName)
                Response.Flush()
                Response.SuppressContent = True
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Log("Errors", Request.UserHostAddress, "", "403 - Requested SystemName do not match your identity: " & Request.LogonUserIdentity.Name & " <> " & aSystemName)
                Exit Sub
            End If

            ' The store is opened read-only. The loop stops at the first certificate whose subject
            ' string equals this distinguished name exactly, so case and spacing must match.
            Dim store As New X509Store(StoreName.Root, StoreLocation.LocalMachine)

            store.Open(OpenFlags.ReadOnly)
            For Each aStoreCertificate As X509Certificate2 In store.Certificates
                If aStoreCertificate.SubjectName.Name = "CN=SOLMEREN-Deploy Root" Then
                    aCertificate = aStoreCertificate
                    aGotCARoot = True
                    Exit For
                End If
            Next
            store.Close()
            ' When no match is found, nothing is written and the request ends with an empty body.
            If aGotCARoot Then
                Log("Certificate", Request.UserHostAddress, "", "Sending CA Root certificate to " & aDomainName & "\" & aSystemName)
                ' X509ContentType.Cert exports the certificate alone in DER form, without any
                ' private key.
                Dim bytes As Byte() = aCertificate.Export(X509ContentType.Cert)
                Response.ContentType = "application/pdf"
                ' The length comes from the exported bytes, e.g. a 900-byte certificate sends
                ' "content-length: 900".
                Response.AppendHeader("content-length", bytes.Length.ToString())
                Response.AppendHeader("content-disposition", "attachment; filename=SOLMEREN.cer")
                Response.BinaryWrite(bytes)
            End If
            Log("Certificate", Request.UserHostAddress, "", "CA Root certificate delivered to system " & aSystemName)

        Catch ex As Exception
            ' Any exception, including one from opening the store or exporting, becomes the
            ' response body and is logged before the Finally block ends the request.
            Response.Write(ex.Message)
            Log("Certificate", Request.UserHostAddress, "", "CA Root certificate NOT delivered to system " & aSystemName & " " & ex.Message)
        Finally
            ' Runs on every path out of the Try, including the gate returns, so the response is
            ' always flushed and completed here.
            HttpContext.Current.Response.Flush()
            HttpContext.Current.Response.SuppressContent = True
            HttpContext.Current.ApplicationInstance.CompleteRequest()
        End Try

    End Sub


End Class
