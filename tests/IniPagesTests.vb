Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Xunit

Public Class IniPagesTests

    ''' <summary>
    ''' Starts from the system's identity form and adds More as name, value pairs; More must hold an
    ''' even count, and a name already present is overwritten.
    ''' </summary>
    Private Shared Function Fields(SystemName As String, ParamArray More As String()) As Dictionary(Of String, String)
        Dim Result = Server.Identity(SystemName)
        For I As Integer = 0 To More.Length - 1 Step 2
            Result(More(I)) = More(I + 1)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Reads one key of the Deploy-Product-Information section with "none" as default, so a missing
    ''' key and a missing file both come back as "none".
    ''' </summary>
    Private Shared Function Read(SystemName As String, IniFileName As String, KeyName As String) As String
        Return Server.Post("Get.aspx", Fields(SystemName, "IniFileName", IniFileName, "AppName", "Deploy-Product-Information", "KeyName", KeyName, "DefaultValue", "none"), Server.ClientCertificate(SystemName))
    End Function

    ''' <summary>
    ''' Sets Phase in the Status section of the given file, posting as the system with its own
    ''' certificate.
    ''' </summary>
    Private Shared Function Write(SystemName As String, IniFileName As String, Value As String) As String
        Return Server.Post("WritePrivateProfileString.aspx", Fields(SystemName, "IniFileName", IniFileName, "AppName", "Status", "KeyName", "Phase", "TheValue", Value), Server.ClientCertificate(SystemName))
    End Function

    <Fact>
    Public Sub Get_Answers_A_Value_Of_The_Share_Or_The_Default()
        Assert.Equal("SOLMEREN-Deploy", Read("PC03", "\Schedule\System.ini", "sql_db"))
        Assert.Equal("none", Read("PC03", "\Schedule\System.ini", "Missing"))
        Assert.Equal("none", Read("PC03", "\Schedule\Missing.ini", "SQL_DB"))
    End Sub

    <Fact>
    Public Sub Written_Value_Is_Read_Back_And_Dates_The_Latest_News()
        ' The file is seeded with another section first; the exact text expected afterwards shows
        ' that section kept and Status appended after it with CRLF line ends.
        Dim Folder As String = Directory.CreateDirectory(Path.Combine(Server.Share, "Status", "PC04")).FullName
        File.WriteAllText(Path.Combine(Folder, "User_Test.ini"), "[Other]" & vbCrLf & "Kept=1" & vbCrLf)

        Assert.Equal("0", Write("PC04", "\Status\PC04\User_Test.ini", "Installing"))
        ' The second write must replace Phase, not add a second line, and each write answers "0".
        Assert.Equal("0", Write("PC04", "\Status\PC04\User_Test.ini", "Done"))

        Dim Text As String = File.ReadAllText(Path.Combine(Folder, "User_Test.ini"))
        Assert.Equal("[Other]" & vbCrLf & "Kept=1" & vbCrLf & "[Status]" & vbCrLf & "Phase=Done" & vbCrLf, Text)
        ' Section and key are asked for in other case (status, PHASE) than written and are still
        ' found.
        Assert.Equal("Done", Server.Post("Get.aspx", Fields("PC04", "IniFileName", "\Status\PC04\User_Test.ini", "AppName", "status", "KeyName", "PHASE", "DefaultValue", ""), Server.ClientCertificate("PC04")))
        Dim Latest As String = Server.Post("LatestNewsUTC.aspx", Server.Identity("PC04"), Server.ClientCertificate("PC04"))
        ' The news time is expected to equal the file's last write time in UTC, to the second.
        Assert.Equal(File.GetLastWriteTimeUtc(Path.Combine(Folder, "User_Test.ini")).ToString("yyyy-MM-dd HH:mm:ss"), Latest)
    End Sub

    <Fact>
    Public Sub Pages_Refuse_Other_Systems_Missing_Or_Forged_Certificates_Paths_Outside_And_Missing_Fields()
        Directory.CreateDirectory(Path.Combine(Server.Share, "Status", "PC05"))
        Dim Other As String = Path.Combine(Server.Share, "Status", "PC05", "User_Other.ini")

        ' Paths that climb out of the share, or through .. into another system's status folder,
        ' are refused and write nothing.
        Assert.Equal("405 Not allowed", Read("PC03", "\..\site\Setup.Ini", "DeployShare"))
        Assert.Equal("405 Not allowed", Write("PC03", "\Status\PC03\..\PC05\User_Other.ini", "x"))
        Assert.False(File.Exists(Other))
        ' PC030 begins with PC03, so this refusal shows the folder is matched by whole name, not
        ' by prefix; the file is deleted first so the later check reflects this run.
        Dim Sibling As String = Path.Combine(Directory.CreateDirectory(Path.Combine(Server.Share, "Status", "PC030")).FullName, "User_Other.ini")
        File.Delete(Sibling)
        Assert.Equal("405 Not allowed", Write("PC03", "\Status\PC030\User_Other.ini", "x"))
        Assert.False(File.Exists(Sibling))
        ' Here the form names PC03 but the certificate is PC05's; in the next post no certificate
        ' is sent, and that answer is expected with a capital A.
        Assert.Equal("405 Not allowed", Server.Post("Get.aspx", Fields("PC03", "IniFileName", "\Schedule\System.ini", "AppName", "a", "KeyName", "b", "DefaultValue", "c"), Server.ClientCertificate("PC05")))
        Assert.Equal("405 Not Allowed", Server.Post("WritePrivateProfileString.aspx", Fields("PC05", "IniFileName", "\Status\PC05\User_Other.ini", "AppName", "a", "KeyName", "b", "TheValue", "c"), ""))
        Assert.False(File.Exists(Other))
        Assert.Equal("405 Not allowed", Server.Post("LatestNewsUTC.aspx", Server.Identity("PC05"), Server.ClientCertificate("PC03")))
        Dim Forged As X509Certificate2
        SyncLock GetType(Certificates)
            ' The forged certificate carries PC03's name but is signed by a freshly created root
            ' rather than the server's.
            Forged = Certificates.Client_Cert_Create(Certificates.Root_Cert_Create(), "CN=PC03,DC=corp,DC=local", False)
        End SyncLock
        ' A certificate whose issuer has the root's name but another key does not get past the TLS handshake.
        Assert.Equal("", Server.Post("LatestNewsUTC.aspx", Server.Identity("PC03"), Server.WritePem("Forged", Forged, CType(Forged.PrivateKey, RSA))))
        ' A form holding only SystemName and UserName, without the other fields of
        ' Server.Identity, gets an empty answer.
        Assert.Equal("", Server.Post("LatestNewsUTC.aspx", New Dictionary(Of String, String) From {{"SystemName", "PC03"}, {"UserName", "SYSTEM"}}, Server.ClientCertificate("PC03")))
    End Sub

End Class
