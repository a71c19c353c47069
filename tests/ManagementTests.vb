Imports System.IO
Imports System.Linq
Imports System.Security.Cryptography.X509Certificates
Imports Xunit

Public Class ManagementTests

    ''' <summary>
    ''' Reads the LocalMachine store read-only and keeps only certificates whose issuer string is
    ''' exactly "CN=SOLMEREN-Deploy Root", so the root itself and any certificate it signed both
    ''' match. ToArray copies the matches out before Finally closes the store, so callers can
    ''' enumerate them after the close.
    ''' </summary>
    Private Shared Function Certificates(Store As StoreName) As X509Certificate2()
        Dim Machine As New X509Store(Store, StoreLocation.LocalMachine)
        Machine.Open(OpenFlags.ReadOnly)
        Try
            Return Machine.Certificates.Cast(Of X509Certificate2).Where(Function(C) C.Issuer = "CN=SOLMEREN-Deploy Root").ToArray()
        Finally
            Machine.Close()
        End Try
    End Function

    <Fact>
    Public Sub Default_Shows_Connections_And_Setup_And_Keeps_One_Root_And_SSL_Certificate()
        ' Posts as PC07 with no client certificate. The status log should then hold a ".Ini file
        ' request" entry that is older than the PC17 status entry posted next.
        Server.Post("Get.aspx", Server.Identity("PC07"), "")
        ' Log entries are stamped to the second (19 characters), so waiting just over one second
        ' makes the two entries' times differ. Their order can then be checked.
        Threading.Thread.Sleep(1100)
        Server.Post("LatestNewsUTC.aspx", Server.Identity("PC17"), Server.ClientCertificate("PC17"))

        ' HTML-decodes the page first so that the textarea content and the setup text compare as
        ' plain text.
        Dim Page As String = Net.WebUtility.HtmlDecode(Server.Get("Default.aspx"))

        ' One entry a line, newest first: this run's status request stands before its older .Ini request.
        Dim Status As String = Text.RegularExpressions.Regex.Match(Page, "<textarea[^>]*Status_TextBox[^>]*>([^<]*)</textarea>").Groups(1).Value
        ' Splits the textarea into one entry per CRLF-separated line and drops empty lines, such
        ' as a trailing line break.
        Dim Entries As String() = Status.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        ' FindIndex returns -1 when no PC17 status entry exists, and the InRange check below
        ' rejects that.
        Dim Newer As Integer = Array.FindIndex(Entries, Function(L) L.Contains("CN=PC17") AndAlso L.EndsWith("-   Status time request"))
        Assert.InRange(Newer, 0, Entries.Length - 1)
        ' Entries after index Newer are older, so the .Ini request must appear somewhere below the
        ' status entry.
        Assert.Contains(Entries.Skip(Newer + 1), Function(L) L.EndsWith("-   Get .Ini file request"))
        ' The first 19 characters of each entry are its timestamp. Ordinal descending order
        ' matches newest-first only while every stamp is fixed-width with its largest unit first.
        Dim Times As String() = Entries.Select(Function(L) L.Substring(0, 19)).ToArray()
        Assert.Equal(Times.OrderByDescending(Function(T) T, StringComparer.Ordinal), Times)
        Assert.Contains("[SOLMEREN-DP]", Page)
        Assert.Contains("DeployShare=" & Server.Share, Page)
        Assert.True(File.Exists(Path.Combine(Server.Site, "Certificates", "SOLMEREN-Deploy Root.Cer")))
        Dim Root As X509Certificate2 = Server.RootCertificate()
        Assert.True(Root.HasPrivateKey)
        Assert.Contains(Certificates(StoreName.Root), Function(C) C.Thumbprint = Root.Thumbprint)
        Dim SSL As X509Certificate2 = Assert.Single(Certificates(StoreName.My))
        ' Uses Mono's certificate parser to check that the root's RSA public key verifies the
        ' signature on the SSL certificate.
        Assert.True(New Mono.Security.X509.X509Certificate(SSL.RawData).VerifySignature(CType(Root.PublicKey.Key, Security.Cryptography.RSA)))
        Dim Names As String = SSL.Extensions("2.5.29.17").Format(False)
        Assert.Contains("DNS Name=localhost", Names)
        Assert.Contains("DNS Name=" & Environment.MachineName, Names)
        Assert.Contains("DNS Name=solmeren-dp", Names)
        ' An empty subject or name field could render as "(none)", so neither string may contain
        ' it.
        Assert.DoesNotContain("(none)", SSL.Subject & Names)

        ' A second load of the page must not issue again: exactly one root and one SSL certificate
        ' must remain in the stores.
        Server.Get("Default.aspx")

        Assert.Single(Certificates(StoreName.Root))
        Assert.Single(Certificates(StoreName.My))
    End Sub

    <Fact>
    Public Sub Root_Key_Is_Not_Served_And_Root_Files_Stay_When_The_Root_Is_Missing_From_The_Store()
        ' Ends with a dot so that appending "Pfx" or "Cer" gives either root file.
        Dim Files As String = Path.Combine(Server.Site, "Certificates", "SOLMEREN-Deploy Root.")
        Dim Pfx As Byte() = File.ReadAllBytes(Files & "Pfx"), Cer As Byte() = File.ReadAllBytes(Files & "Cer")
        ' The private root key file must be refused over HTTPS with a 403 page.
        Assert.Contains("Error 403", Server.Get("Certificates/SOLMEREN-Deploy%20Root.Pfx"))

        Dim Machine As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
        Machine.Open(OpenFlags.ReadWrite)
        Try
            ' Takes the root out of the machine's trusted store and loads the page. Finally puts
            ' the root back, so the other tests still find it even if the page load throws.
            Machine.Remove(New X509Certificate2(Cer))
            Server.Get("Default.aspx")
        Finally
            Machine.Add(New X509Certificate2(Cer))
            Machine.Close()
        End Try
        ' Byte-for-byte equality shows that the page did not regenerate either root file while the
        ' root was missing from the store.
        Assert.Equal(Pfx, File.ReadAllBytes(Files & "Pfx"))
        Assert.Equal(Cer, File.ReadAllBytes(Files & "Cer"))
    End Sub

    <Fact>
    Public Sub Pages_Answer_When_The_Log_Folder_Is_Missing()
        Dim Logs As String = Path.Combine(Server.Site, "log")
        ' Finally moves the log folder back, so a failed assertion does not leave the site without
        ' it.
        Directory.Move(Logs, Logs & ".moved")
        Try
            ' The page must still answer with a bare "yyyy-MM-dd HH:mm:ss" time and nothing else.
            Assert.True(Text.RegularExpressions.Regex.IsMatch(Server.Post("LatestNewsUTC.aspx", Server.Identity("PC17"), Server.ClientCertificate("PC17")), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$"))
        Finally
            Directory.Move(Logs & ".moved", Logs)
        End Try
    End Sub

End Class
