Imports System.Security.Cryptography.X509Certificates
Imports Xunit

''' <summary>
''' Covers enrolment: the request pages refuse a post without a Windows identity, and a client
''' certificate issued by the server's root is checked end to end before being stored.
''' </summary>
Public Class EnrolmentTests

    <Fact>
    Public Sub CAREQ_And_CERTREQ_Answer_Not_Authenticated_Without_A_Windows_Identity()
        ' Both pages are posted with the system's own client certificate and a password, yet the
        ' answer is the not-authenticated text, and CERTREQ still gives it after the machine name
        ' is added.
        Dim Form = Server.Identity("PC03")
        Form("PassWord") = "secret"
        Assert.Equal("403 - Not Authenticated", Server.Post("CAREQ.aspx", Form, Server.ClientCertificate("PC03")))
        Form("X500MachineName") = "CN=PC03,DC=corp,DC=local"
        Assert.Equal("403 - Not Authenticated", Server.Post("CERTREQ.aspx", Form, Server.ClientCertificate("PC03")))
    End Sub

    <Fact>
    Public Sub Issued_Certificate_Chains_To_The_Root_Opens_With_Its_Password_And_Is_Stored_Once()
        Dim Root As X509Certificate2 = Server.RootCertificate()
        Dim Cert As X509Certificate2
        ' Certificate creation holds a lock on the Certificates type, as the other test that
        ' creates certificates does, so the two never run it at once.
        SyncLock GetType(Certificates)
            Cert = Certificates.Client_Cert_Create(Root, "CN=PC08,DC=corp,DC=local", False)
        End SyncLock

        Assert.Equal("CN=SOLMEREN-Deploy Root", Cert.Issuer)
        ' The subject is compared in .NET's display form, which separates the name parts with a
        ' comma and a space.
        Assert.Equal("CN=PC08, DC=corp, DC=local", Cert.Subject)
        Assert.True(New Mono.Security.X509.X509Certificate(Cert.RawData).VerifySignature(CType(Root.PublicKey.Key, Security.Cryptography.RSA)))
        Dim Usage = CType(Cert.Extensions("2.5.29.37"), X509EnhancedKeyUsageExtension).EnhancedKeyUsages
        Assert.NotNull(Usage("1.3.6.1.5.5.7.3.2"))
        ' The DNS name joins the CN with the DC parts: PC08 with corp and local gives
        ' PC08.corp.local.
        Dim Names As String = Cert.Extensions("2.5.29.17").Format(False)
        Assert.Contains("DNS Name=PC08.corp.local", Names)
        Assert.DoesNotContain("solmeren-dp", Names)
        Dim Reopened As New X509Certificate2(Cert.Export(X509ContentType.Pfx, "pass word"), "pass word")
        Assert.True(Reopened.HasPrivateKey)
        Assert.Throws(Of Security.Cryptography.CryptographicException)(Function() New X509Certificate2(Cert.Export(X509ContentType.Pfx, "pass word"), "other"))

        ' Outside a request the base page's constructor cannot map its paths: the page is made
        ' without it and given the connection that the constructor would open.
        Dim Page = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(SOLMEREN)), SOLMEREN)
        Page.SQL_Connection = New Data.SqlClient.SqlConnection("server=localhost;integrated security=no;User ID=SOLMEREN-Deploy;Password=Deploy-Inventory-1;database=SOLMEREN-Deploy")
        Page.SQL_Connection.Open()
        ' The same certificate is stored twice in separate snapshot transactions; each call must
        ' return a positive value, and the final query must find a single row for the serial.
        For Each Repeat In {1, 2}
            Page.SQL_Transaction = Page.SQL_Connection.BeginTransaction(Data.IsolationLevel.Snapshot)
            Assert.True(Page.DB_DO_Certificate("PC08", Cert.SerialNumber, Cert.Subject, False, Cert.Issuer, Now, Cert.NotBefore, Cert.NotAfter) > 0)
            Page.SQL_Transaction.Commit()
        Next
        Page.SQL_Connection.Close()
        Assert.Equal({"CN=SOLMEREN-Deploy Root"}, Inventory.Query("SELECT c.Issuer FROM Certificates c JOIN Systems s ON s.Systems_ID = c.Systems_ID WHERE s.SystemName = 'PC08' AND c.Serial = @p0", Cert.SerialNumber))
    End Sub

End Class
