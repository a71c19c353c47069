Imports System.Diagnostics
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Posts to the started server (https://127.0.0.1:4444/) with curl, as a client machine does, with a
''' client certificate issued by the server's root through Certificates.Client_Cert_Create.
''' </summary>
Public Module Server

    ''' <summary>
    ''' Two folders above the test binaries' folder; the site and deploy share paths are resolved
    ''' from there.
    ''' </summary>
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))
    Public ReadOnly Site As String = Path.Combine(Root, "site")
    Public ReadOnly Share As String = Path.Combine(Root, "deploy")
    ''' <summary>
    ''' Created when the module is first used. It holds the PEM files and the per-field value files
    ''' that curl reads.
    ''' </summary>
    Private ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "solmeren-tests")).FullName
    ''' <summary>
    ''' Caches curl's certificate arguments per system name; it is read and written only inside the
    ''' lock in ClientCertificate.
    ''' </summary>
    Private ReadOnly Issued As New Dictionary(Of String, String)

    Public Function RootCertificate() As X509Certificate2
        ' Loaded with Exportable so that its key can sign the client certificates issued from it.
        Return New X509Certificate2(Path.Combine(Site, "Certificates", "SOLMEREN-Deploy Root.Pfx"), "<root-pfx-password>", X509KeyStorageFlags.Exportable)
    End Function

    ''' <summary>Issues (once per name) a client certificate and returns curl's --cert/--key arguments.</summary>
    Public Function ClientCertificate(SystemName As String) As String
        ' Locks on the Certificates type object, so that tests running in parallel issue one
        ' certificate at a time and check and fill the cache atomically.
        SyncLock GetType(Certificates) ' certificates are made one at a time
            If Not Issued.ContainsKey(SystemName) Then
                Dim Cert As X509Certificate2 = Certificates.Client_Cert_Create(RootCertificate(), "CN=" & SystemName & ",DC=corp,DC=local", False)
                ' Later calls for the same name reuse these files instead of issuing a new
                ' certificate.
                Issued(SystemName) = WritePem(SystemName, Cert, CType(Cert.PrivateKey, RSA))
            End If
            Return Issued(SystemName)
        End SyncLock
    End Function

    Public Function WritePem(Name As String, Cert As X509Certificate2, Key As RSA) As String
        Dim CertFile As String = Path.Combine(Work, Name & ".crt"), KeyFile As String = Path.Combine(Work, Name & ".key")
        File.WriteAllText(CertFile, Pem("CERTIFICATE", Cert.RawData))
        File.WriteAllText(KeyFile, Pem("RSA PRIVATE KEY", Mono.Security.Cryptography.PKCS8.PrivateKeyInfo.Encode(Key)))
        ' Quotes both paths so that a temp folder containing spaces still parses as single curl
        ' arguments.
        Return "--cert """ & CertFile & """ --key """ & KeyFile & """"
    End Function

    Private Function Pem(Label As String, Data As Byte()) As String
        ' Base64 line breaks come out as CRLF, and Replace turns them into LF. The result is one
        ' PEM block with a BEGIN line, wrapped base64 and an END line.
        Return "-----BEGIN " & Label & "-----" & vbLf & Convert.ToBase64String(Data, Base64FormattingOptions.InsertLineBreaks).Replace(vbCrLf, vbLf) & vbLf & "-----END " & Label & "-----" & vbLf
    End Function

    ''' <summary>The identity fields a client posts, for SystemName.</summary>
    Public Function Identity(SystemName As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"DomainName", "CORP"}, {"SystemName", SystemName}, {"UserName", "SYSTEM"}}
    End Function

    ''' <summary>Posts the fields to the page and returns the body; CertArgs are curl's certificate arguments or "".</summary>
    Public Function Post(Page As String, Fields As Dictionary(Of String, String), CertArgs As String) As String
        ' -s silences progress output and -k skips checking the server certificate. An empty
        ' CertArgs only leaves a double space.
        Dim Args As String = "-sk " & CertArgs & " https://127.0.0.1:4444/" & Page
        For Each Field In Fields
            ' Each value goes to its own uniquely named file and is passed as name@file. Curl then
            ' URL-encodes the file's content, so quotes or ampersands in a value never have to
            ' survive command-line quoting.
            Dim ValueFile As String = Path.Combine(Work, Guid.NewGuid().ToString("N"))
            File.WriteAllText(ValueFile, Field.Value)
            Args &= " --data-urlencode """ & Field.Key & "@" & ValueFile & """"
        Next
        Return Curl(Args)
    End Function

    Public Function [Get](Page As String) As String
        Return Curl("-sk https://127.0.0.1:4444/" & Page)
    End Function

    Private Function Curl(Args As String) As String
        Dim Info As New ProcessStartInfo("curl", Args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using P As Process = Process.Start(Info)
            ' Reads standard output to the end before WaitForExit, so a full output pipe cannot
            ' block curl while the test waits for it to exit.
            Dim Body As String = P.StandardOutput.ReadToEnd()
            P.WaitForExit()
            Return Body
        End Using
    End Function

End Module
