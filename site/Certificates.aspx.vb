#Region "Imports"

Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Web

#End Region

Public Class Certificates
    Inherits System.Web.UI.Page

#Region "Module Variables"

    Dim SQL_Connection As New SqlConnection
    Dim SQL_Transaction As SqlTransaction
    Dim DB_OK As Boolean

    Dim Deploy_Share As String = "C:\SOLMEREN-Deploy$"

#End Region

#Region "General"

    ''' <summary>
    ''' Builds a self-signed RSA 4096-bit CA certificate signed with SHA-256 and PKCS#1 padding. Its
    ''' subject is the exact string that Cert_IsValid later requires as a client certificate's
    ''' issuer, so the two strings must stay identical.
    ''' </summary>
    Public Shared Function Root_Cert_Create() As X509Certificate2

        Dim RootCert As X509Certificate2

        'Root Certificate
        Dim RSA_Key As New RSACryptoServiceProvider(4096)
        ' validity: 99 years
        Dim validityDays% = 365 * 99


        Dim rootReq As CertificateRequest
        rootReq = New CertificateRequest(
            "CN=SOLMEREN-Deploy Root", RSA_Key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        'root ca extensions
        rootReq.CertificateExtensions.Add(
            New X509KeyUsageExtension(
                X509KeyUsageFlags.KeyCertSign, True))
        rootReq.CertificateExtensions.Add(
            New X509SubjectKeyIdentifierExtension(rootReq.PublicKey, False))
        ' Marks the certificate as a CA with no path-length limit (the 0 is ignored because the
        ' second argument is False), and makes the extension critical.
        rootReq.CertificateExtensions.Add(
            New X509BasicConstraintsExtension(True, False, 0, True))
        ' Validity starts one day in the past, so a verifier whose clock runs up to a day behind
        ' still accepts the certificate. It ends 99*365 = 36135 days from now.
        RootCert = rootReq.CreateSelfSigned(
            DateTimeOffset.UtcNow.AddDays(-1),
            DateTimeOffset.UtcNow.AddDays(validityDays))
        ' The private key is attached only if the result lacks one, so the returned certificate
        ' can sign client certificates as ParentCert in Client_Cert_Create.
        If RootCert.HasPrivateKey = False Then
            RootCert = RootCert.CopyWithPrivateKey(RSA_Key)
        End If

        Return RootCert

    End Function

    ''' <summary>
    ''' Adds the certificate to the local machine's trusted root store and returns True unless Add
    ''' throws. Open sits outside the Try, so a failure to open the store, such as missing write
    ''' rights, surfaces as an exception instead of a False result.
    ''' </summary>
    Public Shared Function RootCert_Install_Trusted(C As X509Certificate2) As Boolean

        Dim Root_Store As X509Store
        Dim Successful As Boolean

        Successful = True
        Root_Store = New X509Store(StoreName.Root, StoreLocation.LocalMachine)

        Root_Store.Open(OpenFlags.ReadWrite)
        Try
            Root_Store.Add(C)
        Catch ex As Exception
            Successful = False
        Finally
            Root_Store.Close()
        End Try

        Return Successful

    End Function

    ''' <summary>
    ''' Issues a 2048-bit RSA certificate signed by ParentCert, which must hold its private key. The
    ''' subject is an X.500 name such as "CN=PC01,DC=corp,DC=local", and the certificate is valid
    ''' for 25*365 = 9125 days starting one day ago.
    ''' </summary>
    Public Shared Function Client_Cert_Create(ByVal ParentCert As X509Certificate2, ByVal X500MachineName As String, ByVal SSL As Boolean) As X509Certificate2

        Dim ClientCert As X509Certificate2

        'Computer Certificate
        Dim RSA_Key As New RSACryptoServiceProvider(2048)
        Dim validityDays% = 365 * 25

        Dim ClientReq As CertificateRequest
        ClientReq = New CertificateRequest(
            X500MachineName, RSA_Key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        'Client Auth and Remote Desktop Auth
        ClientReq.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.KeyEncipherment Or X509KeyUsageFlags.NonRepudiation Or X509KeyUsageFlags.DigitalSignature, True))

        Dim oidClientAuth = New Oid("1.3.6.1.5.5.7.3.2")
        Dim oidServerAuth = New Oid("1.3.6.1.5.5.7.3.1")
        Dim oidCollection As New OidCollection

        oidCollection.Add(oidClientAuth)
        oidCollection.Add(oidServerAuth)
        ClientReq.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(oidCollection, True))

        Dim SANBuilder As SubjectAlternativeNameBuilder
        ' VB array bounds are inclusive, so this holds 21 random bytes.
        Dim SerialNumber(20) As Byte
        Dim MachineName As String

        Using RNG As RandomNumberGenerator = RandomNumberGenerator.Create()
            RNG.GetBytes(SerialNumber)
        End Using
        ' Clearing the top bit keeps the serial positive, and setting 0x40 keeps the leading byte
        ' nonzero, so the first byte always falls in 0x40..0x7F. For example, 0xC3 becomes 0x43
        ' and 0x05 becomes 0x45.
        SerialNumber(0) = CByte((SerialNumber(0) And &H7F) Or &H40)

        'Subject Alternative Names
        SANBuilder = New SubjectAlternativeNameBuilder
        SANBuilder.AddIpAddress(IPAddress.Loopback)
        SANBuilder.AddIpAddress(IPAddress.IPv6Loopback)
        SANBuilder.AddDnsName("localhost")

        ' For "CN=PC01,DC=corp,DC=local" this yields "PC01". A name without a comma makes IndexOf
        ' return -1, and Substring then throws.
        MachineName = X500MachineName.Replace("CN=", "")
        MachineName = MachineName.Substring(0, MachineName.IndexOf(","))

        SANBuilder.AddDnsName(MachineName)
        ' Turns the full name into a dotted DNS name, here "PC01.corp.local".
        SANBuilder.AddDnsName(X500MachineName.Replace("CN=", "").Replace(",DC=", "."))

        'SOLMEREN-Deploy Server alias
        If SSL And Environment.MachineName.ToUpper <> "SOLMEREN-DP" Then
            SANBuilder.AddDnsName("solmeren-dp")

            Dim DOMAIN = X500MachineName.Substring(X500MachineName.IndexOf(",DC="))
            Dim SANdns As String = "solmeren-dp" + DOMAIN.Replace(",DC=", ".")
            SANBuilder.AddDnsName(SANdns)

        End If


        ClientReq.CertificateExtensions.Add(SANBuilder.Build())

        ' Create returns a certificate without a private key, so CopyWithPrivateKey pairs it with
        ' the newly generated key before it is returned.
        ClientCert = ClientReq.Create(ParentCert,
                                  DateTimeOffset.UtcNow.AddDays(-1),
                                  DateTimeOffset.UtcNow.AddDays(validityDays),
                                  SerialNumber).CopyWithPrivateKey(RSA_Key)

        Return ClientCert

    End Function

    ''' <summary>
    ''' Follows the same pattern as RootCert_Install_Trusted, but targets the current user's
    ''' personal store. Failing to open the store likewise throws rather than returning False.
    ''' </summary>
    Public Shared Function ClientCert_Install(C As X509Certificate2) As Boolean

        Dim My_Store As X509Store
        Dim Successful As Boolean

        Successful = True
        My_Store = New X509Store(StoreName.My, StoreLocation.CurrentUser)

        My_Store.Open(OpenFlags.ReadWrite)
        Try
            My_Store.Add(C)
        Catch ex As Exception
            Successful = False
        Finally
            My_Store.Close()
        End Try

        Return Successful

    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' Checks the request's client certificate in a fixed order: presence, issuer, IsValid, date
    ''' window, then subject. It stops at the first failure and leaves that failure's message in
    ''' Reason. Reason stays "OK" and the result stays True only when every check passes.
    ''' </summary>
    Public Shared Function Cert_IsValid(Request As HttpRequest, SystemName As String, ByRef Reason As String) As Boolean

        'As Per Request HttpClientCertificates.Subject
        'CN=SOLMEREN-Deploy Workstation


        Dim Result As Boolean = True
        Dim Client_Cert As HttpClientCertificate

        Reason = "OK"

        If IsNothing(Request.ClientCertificate) Then
            Reason = "403.7 - Client certificate required"
            Result = False
        Else

            Client_Cert = Request.ClientCertificate

            If Not Client_Cert.IsPresent Then
                Reason = "403.7 - Client certificate required"
                Result = False
            Else

                ' The issuer must match the root certificate's subject exactly, character for
                ' character and case included.
                If Client_Cert.Issuer <> "CN=SOLMEREN-Deploy Root" Then
                    Reason = "403.16 - Client certificate Is untrusted Or invalid"
                    Result = False
                Else

                    If Not Client_Cert.IsValid Then
                        Reason = "403.16 - Client certificate Is untrusted Or invalid"
                        Result = False
                    Else
                        ' Both ends of the validity window are compared against local Now.
                        If Client_Cert.ValidFrom > Now Then
                            Reason = "403.17 - Client certificate is not yet valid"
                            Result = False
                        ElseIf Client_Cert.ValidUntil < Now Then
                            Reason = "403.17 - Client certificate has expired"
                            Result = False
                        ElseIf Not Client_Cert.Subject.Replace(" ", "").ToUpper.EndsWith("CN=" & SystemName.ToUpper) And Not Client_Cert.Subject.Replace(" ", "").ToUpper.StartsWith("CN=" & SystemName.ToUpper & ",") Then
                            Reason = "403 - Client certificate no match for systemname"
                            Result = False
                        End If
                    End If


                End If

            End If
        End If


        Return Result

    End Function


#End Region

End Class
