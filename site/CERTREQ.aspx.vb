Imports System.Data.SqlClient
Imports System.Environment
Imports System.IO
Imports System.Net.Dns
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Xml.Serialization

''' <summary>
''' Page that issues a machine a client certificate signed by the local root CA. It creates and
''' trusts that root on first use, returns the certificate with its private key as a
''' password-protected PFX download, and records the certificate in the database.
''' </summary>
Public Class CERTREQ
    Inherits SOLMEREN
    Implements System.Web.SessionState.IRequiresSessionState

    Private Sub CERTREQ_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Only requests on port 4444 or from this machine get past this gate. For example, a
        ' remote request on port 443 is rejected, while a local request on port 443 passes.
        If Request.Url.Port <> 4444 And Not Request.IsLocal Then
            Response.Write("405 Not Allowed")
            Response.Flush()
            Response.End()
            Exit Sub
        End If

        ' CA_Root_Created becomes True once the root is found in the machine store or freshly
        ' installed. A client certificate is issued only in that case.
        Dim CA_Root_Created As Boolean = False
        Dim RootCert As X509Certificate2
        Dim DomainName As String = ""
        Dim FullChainBack As Byte()
        Dim Keys As String()
        Dim PassEncr As String = ""
        Dim PassWord As String = ""
        Dim SystemName As String = ""
        Dim UserName As String = ""
        Dim X500MachineName As String = ""
        ' Form keys are matched by exact name and unknown keys are ignored. Missing fields stay as
        ' empty strings, which the checks below reject for DomainName, SystemName and PassWord.
        Keys = Request.Form.AllKeys
        For I As Integer = 0 To Keys.Length - 1
            Select Case Keys(I)
                Case "X500MachineName"
                    X500MachineName = Request.Form(Keys(I))
                Case "DomainName"
                    DomainName = Request.Form(Keys(I))
                Case "SystemName"
                    SystemName = Request.Form(Keys(I))
                Case "UserName"
                    UserName = Request.Form(Keys(I))
                Case "PassWord"
                    PassWord = Request.Form(Keys(I))
            End Select
        Next

        ' If reading LogonUserIdentity throws, the same two entries are written without the
        ' account name, so the request is always logged.
        Try
            Log("Certificate", Request.UserHostAddress, "", "Cert request: " + Request.LogonUserIdentity.Name + " " + X500MachineName)
            Log("connections", Request.UserHostAddress, "", "Cert request: " + Request.LogonUserIdentity.Name + " " + X500MachineName)
        Catch ex As Exception
            Log("Certificate", Request.UserHostAddress, "", "Cert request: " + X500MachineName)
            Log("connections", Request.UserHostAddress, "", "Cert request: " + X500MachineName)
        End Try

        Try
            ' Each rejection writes a 403 text, flushes, suppresses further content, completes the
            ' request and exits. The Finally block still runs afterwards.
            If Not Request.IsAuthenticated Then
                Response.Write("403 - Not Authenticated")
                Response.Flush()
                Response.SuppressContent = True
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Log("Errors", Request.UserHostAddress, "", "403 - Not authenticated " + SystemName)
                Exit Sub
            End If
            If Not Request.IsSecureConnection Then
                Response.Write("403 - Secure connection required")
                Response.Flush()
                Response.SuppressContent = True
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Log("Errors", Request.UserHostAddress, "", "403 - Secure connection required " + SystemName)
                Exit Sub
            End If
            ' Machine accounts authenticate as DOMAIN\NAME$, so the trailing $ is trimmed and the
            ' comparison ignores case. For example, identity "CORP\PC01$" with DomainName "corp"
            ' and SystemName "pc01" gives "CORP\PC01" on both sides and passes. The second clause
            ' lets a local request through when SystemName is this server's own machine name.
            If Not Request.LogonUserIdentity.Name.ToUpper().TrimEnd("$"c) = DomainName.ToUpper() + "\" + SystemName.ToUpper() And
                Not (Request.IsLocal And SystemName.ToUpper() = Environment.MachineName.ToUpper()) Then
                Response.Write("403 - Requested SystemName do not match your identity: " + Request.LogonUserIdentity.Name + " <> " + SystemName)
                Response.Flush()
                Response.SuppressContent = True
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Log("Errors", Request.UserHostAddress, "", "403 - Requested SystemName do not match your identity: " + Request.LogonUserIdentity.Name + " <> " + SystemName)
                Exit Sub
            End If
            ' Spaces are removed before comparing, so "CN = PC01, OU=Sales" becomes
            ' "CN=PC01,OU=SALES" and starts with "CN=PC01,". The required comma rejects a bare
            ' "CN=PC01" and also a longer name such as "CN=PC012,...".
            If DomainName.Trim() = "" Or SystemName.Trim() = "" Or PassWord.Trim() = "" Or Not X500MachineName.Replace(" ", "").ToUpper().StartsWith("CN=" + SystemName.ToUpper() + ",") Then
                Response.Write("403 - Requested SystemName do not match your identity: " + Request.LogonUserIdentity.Name + " <> " + SystemName)
                Response.Flush()
                Response.SuppressContent = True
                HttpContext.Current.ApplicationInstance.CompleteRequest()
                Log("Errors", Request.UserHostAddress, "", "403 - Requested SystemName do not match your identity: " + Request.LogonUserIdentity.Name + " <> " + SystemName)
                Exit Sub
            End If

            ' The LocalMachine Root store is searched for the subject CN=SOLMEREN-Deploy Root,
            ' ignoring spaces and case. The first match becomes the signing certificate.
            Dim store As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadOnly)
            For Each StoreCert As X509Certificate2 In store.Certificates
                If StoreCert.SubjectName.Name.Replace(" ", "").ToUpper = ("CN=SOLMEREN-Deploy Root").Replace(" ", "").ToUpper Then
                    RootCert = StoreCert
                    CA_Root_Created = True
                    Exit For
                End If
            Next
            store.Close()
            ' A new root is created only when it is absent from the store and neither saved file
            ' exists. If a file exists but the store lacks the root, CA_Root_Created stays False
            ' and no client certificate is produced.
            If CA_Root_Created = False And Not File.Exists(Server.MapPath("~/Certificates/SOLMEREN-Deploy Root.Pfx")) And Not File.Exists(Server.MapPath("~/Certificates/SOLMEREN-Deploy Root.Cer")) Then
                ' 20210514: Changed for multiple logon attempts (only one succeds, due to missing root cert...)
                ' see Root_Cert_Create()
                ' https://www.youtube.com/watch?v=67pJAbn3fvU
                Log("Certificate", Request.UserHostAddress, "", "Creating CA Root certificate")
                ' The new root is exported twice: as a PFX carrying its private key and as a
                ' public-only .cer. A failure writing either file is logged and does not stop
                ' installation.
                RootCert = Certificates.Root_Cert_Create()
                FullChainBack = RootCert.Export(X509ContentType.Pfx, "<ROOT_PFX_PASSWORD>")
                Dim RootCertBack As Byte() = RootCert.Export(X509ContentType.Cert)
                Try
                    File.WriteAllBytes(Server.MapPath("~/Certificates/SOLMEREN-Deploy Root.Cer"), RootCertBack)
                    File.WriteAllBytes(Server.MapPath("~/Certificates/SOLMEREN-Deploy Root.Pfx"), FullChainBack)
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                    Log("Certificate", Request.UserHostAddress, "", ex.Message)
                End Try
                ' Re-importing the PFX with PersistKeySet and MachineKeySet stores the private key
                ' in the machine key store, so later requests can sign with the root found in the
                ' store. CA_Root_Created takes the result of the last install call.
                Dim certCollection As New X509Certificate2Collection()
                certCollection.Import(FullChainBack, "<ROOT_PFX_PASSWORD>", X509KeyStorageFlags.PersistKeySet Or X509KeyStorageFlags.MachineKeySet)
                For Each rootChainCert As X509Certificate2 In certCollection
                    Log("Certificate", Request.UserHostAddress, "", "Install Root certificate in TrustedRoots store")
                    RootCert = rootChainCert
                    CA_Root_Created = Certificates.RootCert_Install_Trusted(rootChainCert)
                Next
            End If
            If CA_Root_Created = True Then
                Log("Certificate", Request.UserHostAddress, "", "Creating client certificate for " + X500MachineName)
                Dim Cert As X509Certificate2 = Certificates.Client_Cert_Create(RootCert, X500MachineName, False)
                Log("Certificate", Request.UserHostAddress, "", "Exporting to PFX client certificate for " + X500MachineName)
                ' The PFX is protected with the caller's PassWord, which was required to be
                ' non-blank above.
                FullChainBack = Cert.Export(X509ContentType.Pfx, PassWord)

                Response.ContentType = "application/pdf"
                ' Content-Length is the exact PFX byte count, and the attachment is named
                ' SOLMEREN.pfx.
                Response.AppendHeader("content-length", FullChainBack.Length.ToString())
                Response.AppendHeader("content-disposition", "attachment; filename=SOLMEREN.pfx")
                Response.BinaryWrite(FullChainBack)
                ' The public part is saved as ~/Certificates/DomainName-SystemName.cer;
                ' File.WriteAllBytes replaces an earlier file for the same system. The database
                ' row gets serial, subject, issuer, issue time and validity period.
                Dim CertificateBack As Byte() = Cert.Export(X509ContentType.Cert)
                File.WriteAllBytes(Server.MapPath("~/Certificates/" + DomainName + "-" + SystemName + ".cer"), CertificateBack)
                DB_DO_Certificate(SystemName, Cert.SerialNumber, Cert.Subject, False, Cert.Issuer, Now, Cert.NotBefore, Cert.NotAfter)
                ' Commit and close end the database work for this request, and happen only when a
                ' certificate was issued.
                SQL_Transaction.Commit()
                SQL_Connection.Close()
            End If

            Log("Certificate", Request.UserHostAddress, "", "Client Certificate delivered to system " + X500MachineName)
        Catch ex As Exception
            ' Any exception's message goes both into the response body and into the log.
            Response.Write(ex.Message)
            Log("Certificate", Request.UserHostAddress, "", "Client Certificate NOT delivered to system " + X500MachineName + " " + ex.Message)
        Finally
            ' Finally runs on every path, including the early 403 exits. It flushes, suppresses
            ' further output and completes the request, so nothing from the rest of the page
            ' pipeline follows the PFX bytes.
            HttpContext.Current.Response.Flush()
            HttpContext.Current.Response.SuppressContent = True
            HttpContext.Current.ApplicationInstance.CompleteRequest()
        End Try
    End Sub

End Class
