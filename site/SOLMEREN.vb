Imports System.IO
Imports System.Web
Imports System.Data.SqlClient
Imports System.Collections.Specialized

''' <summary>
''' Page class that acts as the data layer for scan results. It reads its settings from ini files
''' and opens one SQL Server connection with one open transaction in its constructor. Its
''' lookup-or-insert methods return row ids, and its builder methods return lists of statements that
''' DB_do runs as one batch. Callers first resolve ids through DB_Do_System, DB_Do_User and
''' DB_Do_Software, then pass those ids into the link-table, update and hardware methods.
''' </summary>
Public Class SOLMEREN
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Plain holder for a system name, user name, domain name and destination string.
    ''' </summary>
    Structure FileMetaData_Structure_Type
        Public SystemName As String
        Public UserName As String
        Public DomainName As String
        Public Destination As String
    End Structure
    ''' <summary>
    ''' Result of one task item on one system. DB_Systems_TaskActions stores ItemName,
    ''' ItemDescription, Action, ExitCode, ExitString, StartTime and EndTime. It keys the row by the
    ''' system id, the task id passed beside this record, and ItemName. The task itself is
    ''' registered by name through DB_DO_Tasks.
    ''' </summary>
    Public Structure TasksAction_Structure_Type
        Public Tasks_ID As Integer
        Public TaskName As String
        Public TaskDescription As String
        Public ItemName As String
        Public ItemDescription As String
        Public Action As String
        Public ExitCode As String
        Public ExitString As String
        ''' <summary>
        ''' Times are kept as text. DB_Systems_TaskActions turns every dot into a colon before
        ''' storing, so a time written with dots as separators arrives with colons.
        ''' </summary>
        Public StartTime As String
        Public EndTime As String
        Public DurationTime As String
    End Structure

    ''' <summary>
    ''' Manufacturer is resolved to a Manufacturers row by name when DB_SQL_HW_SoundCards builds its
    ''' insert; Description and ProductName are stored as text.
    ''' </summary>
    Public Structure SoundCards_Type
        Public Manufacturer As String
        Public Description As String
        Public ProductName As String
    End Structure
    Public Structure Batteries_Type
        Public Manufacturer As String
        Public Description As String
        Public DeviceID As String
        Public Chemistry As String
        Public Voltage As String
    End Structure

    ''' <summary>
    ''' Everything gathered about one computer. DB_Do_System with Basic False writes the scalar
    ''' fields to the Systems row, after turning Manufacturer_Name and the five operating-system
    ''' fields into ids. Each array feeds the matching DB_SQL_HW_ builder.
    ''' </summary>
    Public Structure System_Rec_Type
        Public Systems_ID As Integer
        Public ChassisType As String
        Public OS_Description As String
        ''' <summary>
        ''' The text "MISSING" here is a marker. DB_Do_System then reloads the description already
        ''' stored for the system instead of writing the marker itself.
        ''' </summary>
        Public AD_Description As String
        Public DomainRole As String
        ''' <summary>
        ''' Not stored as text in Systems. DB_DO_Manufacturer turns it into a Manufacturers_ID,
        ''' creating the manufacturer row the first time the name is seen.
        ''' </summary>
        Public Manufacturer_Name As String
        Public Model As String
        Public Serial As String
        Public ProductKey As String
        Public ProductKeyOEM As String
        Public IEVersion As String '0269
        Public Version As String
        Public SystemDrive As String
        Public Memory As String
        Public MemoryMax As String
        Public MemoryBanks As String
        Public MemoryBanks_Used As String
        Public MemoryBanks_Free As String
        ''' <summary>
        ''' Together with ServicePack, OSArchitecture, OSVersion and OSReleaseID, this forms the
        ''' lookup key of an OperatingSystems row. All five are also copied as text into the Systems
        ''' row.
        ''' </summary>
        Public OperatingSystem As String
        Public OSArchitecture As String
        Public OSVersion As String
        Public OSReleaseID As String
        Public ServicePack As String

        ''' <summary>
        ''' Device lists, one per hardware kind. Each builder walks its array with For Each, so the
        ''' array must exist. An empty array makes the builder emit no insert for that kind, only
        ''' its leading DELETE where it has one.
        ''' </summary>
        Public BaseBoards_Rec_Array() As BaseBoards_Type
        Public Batteries_Rec_Array() As Batteries_Type
        Public BIOS_Rec_Array() As BIOS_Type
        Public Enclosure_Rec_Array() As Enclosure_Type
        Public KeyBoards_Rec_Array() As KeyBoards_Type
        Public LogicalDisk_Rec_Array() As LogicalDisks_Type
        Public MemDevice_Rec_Array() As MemDevice_Type
        Public NetworkAdapters_Rec_Array() As NetworkAdapters_Type
        Public OnboardDevices_Rec_Array() As OnboardDevices_Type
        Public ParallelPorts__Rec_Array() As ParallelPorts_Type
        Public PhysicalDiskDrives_Rec_Array() As PhysicalDiskDrives_Type
        Public Processor_Rec_Array() As Processor_Type
        Public SerialPorts_Rec_Array() As SerialPorts_Type
        Public SoundCards_Rec_Array() As SoundCards_Type
        Public VideoAdapters_Rec_Array() As VideoAdapters_Type
    End Structure

    ''' <summary>
    ''' DriverDate is expected as an eight-digit year-month-day string. DB_SQL_HW_VideoAdapters
    ''' stores any other text as an empty string.
    ''' </summary>
    Structure VideoAdapters_Type
        Public Manufacturer As String
        Public Description As String
        Public AdapterCompatibility As String
        Public AdapterRAM As String
        Public AdapterDAC_Type As String
        Public DriverVersion As String
        Public DriverDate As String
        Public DriverFiles As String
        Public VideoMode As String
        Public VideoProcessor As String

    End Structure

    ''' <summary>
    ''' Manufacturer is resolved by name in DB_SQL_HW_BaseBoards; Description, Product, Version and
    ''' SerialNumber are stored as text.
    ''' </summary>
    Structure BaseBoards_Type
        Public Manufacturer As String
        Public Description As String
        Public Product As String
        Public Version As String
        Public SerialNumber As String

    End Structure

    ''' <summary>
    ''' ChassisType, LockPresent and ServicePhilosophy are kept as text and written as quoted
    ''' literals by DB_SQL_HW_Enclosures.
    ''' </summary>
    Structure Enclosure_Type
        Public Manufacturer As String
        Public Description As String
        Public ChassisType As String
        Public LockPresent As String
        Public SerialNumber As String
        Public ServicePhilosophy As String

    End Structure

    Structure BIOS_Type
        Public Manufacturer As String
        Public Description As String
        Public Serial As String
        Public Version As String


    End Structure

    Structure KeyBoards_Type
        Public Manufacturer As String
        Public Description As String
        Public Layout As String
        Public NumberOfFunctionKeys As String

    End Structure

    ''' <summary>
    ''' Size and FreeSpace are 32-bit Integers, so the caller must fit them in that range. They are
    ''' written with ToString, and IsSystemDrive is written as "True" or "False".
    ''' </summary>
    Structure LogicalDisks_Type
        Public DeviceID As String
        Public IsSystemDrive As Boolean
        Public FileSystem As String
        Public Size As Integer
        Public FreeSpace As Integer
    End Structure

    ''' <summary>
    ''' The flag fields are Char. DB_SQL_HW_NetworkAdapters stores every flag except IP_Enabled as
    ''' "0" unless it is exactly "1". An unset Char holds the null character and so ends up as "0".
    ''' </summary>
    Structure NetworkAdapters_Type
        Public Manufacturer As String
        ''' <summary>
        ''' Written exactly as held, without the "0"/"1" normalisation the other flags get.
        ''' </summary>
        Public IP_Enabled As Char '0233-1
        Public Description As String
        Public MAC As String
        Public IPv4_Address As String
        Public IPv6_Address As String
        Public IPv4_Subnet As String
        Public IPv6_Subnet As String
        Public IP_Default_Gateway As String
        Public IP_Gateway_Cost_Metric As String
        Public DHCP_Enabled As Char
        Public DHCP_Server As String
        Public DHCP_LeaseObtained As String
        Public DHCP_LeaseExpired As String
        Public Netbios_Options As String
        Public DNS_Domain As String
        Public DNS_Hostname As String
        Public DNS_Primary As String
        Public DNS_Secondary As String
        Public DNS_Tertiary As String
        Public DNS_DomainSuffixSearchOrder As String
        Public DNS_Enabled_For_WINS As Char
        Public DNS_Enabled_Domain_Registration As Char
        Public DNS_Enabled_Full_Registration As Char
        Public WINS_Enable_LMHosts As Char
        Public WINS_Primary As String
        Public WINS_Secondary As String
        Public Database_Path As String
        Public IP_Filter_Security_Enabled As Char
        Public Tcp_Window_Size As String
    End Structure

    ''' <summary>
    ''' DB_SQL_HW_OnboardDevices takes the system id from its own argument and does not write
    ''' HW_OnboardDevices_ID or Systems_ID from here.
    ''' </summary>
    Structure OnboardDevices_Type
        Public HW_OnboardDevices_ID As Integer
        Public Systems_ID As Integer
        Public Manufacturer As String
        Public Description As String
        Public PartNumber As String
        Public DeviceType As String
        Public SKUNumber As String
    End Structure

    Structure ParallelPorts_Type
        Public Manufacturer As String
        Public Description As String
        Public DeviceID As String

    End Structure

    ''' <summary>
    ''' Every field is text and is quote-escaped by DB_SQL_HW_PhysicalDisks. Numeric values such as
    ''' Size or TotalSectors therefore reach the database as quoted literals.
    ''' </summary>
    Structure PhysicalDiskDrives_Type
        Public Name As String
        Public Manufacturer As String
        Public Description As String
        Public Model As String
        Public SerialNumber As String
        Public FirmwareRevision As String
        Public DeviceID As String
        Public ConfigManagerErrorCode As String
        Public Index As String
        Public InterfaceType As String
        Public MediaType As String
        Public Partitions As String
        Public PNPDeviceID As String
        Public SCSIBus As String
        Public SCSILogicalUnit As String
        Public SCSIPort As String
        Public SCSITargetId As String
        Public Signature As String
        Public Size As String
        Public Status As String
        Public TotalCylinders As String
        Public TotalHeads As String
        Public TotalSectors As String
        Public TotalTracks As String
        Public TracksPerCylinder As String
        Public SectorsPerTrack As String
    End Structure

    ''' <summary>
    ''' Systems_ID is text here. DB_SQL_HW_Processors does not read it and uses its System_ID
    ''' argument instead.
    ''' </summary>
    Structure Processor_Type
        Public Systems_ID As String
        Public Manufacturer As String
        Public Name As String
        Public Description As String
        Public DeviceID As String
        Public ProcessorID As String
        Public Version As String
        Public Revision As String
        Public AddressWidth As String
        Public Architecture As String
        Public NumberOfCores As String
        Public NumberOfLogicalProcessors As String
        Public Availability As String
        Public ErrorCode As String
        Public Status As String
        Public CurrentClockSpeed As String
        Public MaximumClockSpeed As String
        Public ExternalClockSpeed As String
        Public DataWidth As String
        Public Family As String
        Public L2CacheSize As String
        Public L2CacheSpeed As String
        Public L3CacheSize As String
        Public L3CacheSpeed As String
        Public Level As String
        Public ProcessorType As String
        Public Role As String
        Public SocketDesignation As String

    End Structure

    Structure SerialPorts_Type
        Public Manufacturer As String
        Public Description As String
        Public DeviceID As String
        Public ProviderType As String

    End Structure

    ''' <summary>
    ''' One Windows Update entry as seen on a system. DB_DO_WU upserts the shared WU row and writes
    ''' the row id back into WU_ID through its ByRef parameter. DB_DO_Systems_WU then links that id
    ''' to a system using the two source flags, and History feeds DB_DO_WU_History.
    ''' </summary>
    Structure WU_Structure_Type
        Public WU_ID As String
        Public Update_ID As String
        Public Revision As String
        Public MoreInfoUrls As String
        Public Category As String
        Public IsInstalled As Boolean
        Public Title As String
        ''' <summary>
        ''' Only the date part reaches the database, formatted as yyyy-MM-dd.
        ''' </summary>
        Public LastDeploymentChangeTime As Date
        Public KBArticleIDs As String
        Public Description As String
        ''' <summary>
        ''' Expected as yyyyMMdd; DB_DO_Systems_WU blanks any other text. It is written only when
        ''' the system link row is first inserted.
        ''' </summary>
        Public Deadline As String
        Public SupportUrl As String
        ''' <summary>
        ''' Which of these two flags is True picks the Systems_WU statement. When both are True the
        ''' Windows Update statement replaces the managed-server one; when neither is, nothing is
        ''' written.
        ''' </summary>
        Public IsWindowsUpdate As Boolean  '0282
        Public IsManagedServer As Boolean  '0282
        Public History() As WU_History_Structure_Type '0282

    End Structure

    ''' <summary>
    ''' One install or uninstall event for an update. DB_DO_WU_History fills the two _Text fields
    ''' from the numeric codes and hands them back through its ByRef parameter.
    ''' </summary>
    Structure WU_History_Structure_Type
        Public ActionTime As Date
        Public HResult As String
        ''' <summary>
        ''' Operation 1 is stored as Install and 2 as UnInstall; any other value is stored as Other.
        ''' </summary>
        Public Operation As Integer
        Public Operation_Text As String '0280
        ''' <summary>
        ''' Code 0 becomes Default, 1 Managed Server and 2 MS Update Server; 3 and any other value
        ''' become Others.
        ''' </summary>
        Public InstallServerType As Integer '0274
        Public InstallServerType_Text As String '0281

    End Structure


    ''' <summary>
    ''' Users are keyed by UserName plus DomainName. DB_Do_User returns the Users_ID, which the
    ''' caller must put here before DB_DO_System_User links the user to a system.
    ''' </summary>
    Structure User_Rec_Type
        Public Users_ID As Integer
        Public UserName As String
        Public DomainName As String
        ''' <summary>
        ''' Written only when the Systems_Users link is first inserted. Later calls change only
        ''' Affinity_Time, taken from LastUseTime, and Last_ScanTime.
        ''' </summary>
        Public Affinity_Code As String
        Public SID As String
        Public LastUseTime As String
    End Structure
    ''' <summary>
    ''' Holds the four values that DB_SQL_Features takes as separate arguments.
    ''' </summary>
    Structure Feature_Rec_Type
        Public DisplayName As String
        Public Name As String
        Public InstallState As String
        Public Status As String
    End Structure
    ''' <summary>
    ''' One memory module. Manufacturer is resolved by name in DB_SQL_HW_MemoryDevice; every other
    ''' field is stored as escaped text.
    ''' </summary>
    Structure MemDevice_Type
        Public Manufacturer As String
        Public Description As String
        Public PartNumber As String
        Public BankLabel As String
        Public Size As String
        Public Speed As String
        Public FormFactor As String
        Public MemoryType As String
        Public DataWidth As String
        Public DeviceLocator As String
    End Structure

    ''' <summary>
    ''' One installed product or update. ProductCode, DisplayName and DisplayVersion together
    ''' identify the shared Software row. Software_ID must hold that row's id before the
    ''' Systems_Software methods run, and ParentName names the product an update belongs to.
    ''' </summary>
    Structure SW_Rec_Type
        Public Profile As String
        Public Manufacturers_ID As Integer
        Public Software_ID As Integer
        Public Systems_Software_ID As Integer
        Public ParentName As String
        Public ProductCode As String
        Public Publisher As String
        Public DisplayName As String
        Public DisplayVersion As String
        ''' <summary>
        ''' Kept only when it parses as yyyyMMdd, and then stored unchanged; anything else is stored
        ''' as an empty string.
        ''' </summary>
        Public InstallDate As String
        Public InstallLocation As String
        Public InstallSource As String
        Public LocalInstallSource As String
        Public UninstallString As String
        ''' <summary>
        ''' Char flags written unchanged into the Software row; Empty_Software_Rec sets both to "0".
        ''' </summary>
        Public IsUpdate As Char
        Public IsSystemComponent As Char
    End Structure

    ''' <summary>
    ''' The one connection every DB_ method builds its commands on, opened by New. If New failed to
    ''' open it, each command throws on execution, and the methods that catch this return their -1,
    ''' 0 or False results.
    ''' </summary>
    Public SQL_Connection As New SqlConnection
    ''' <summary>
    ''' Snapshot transaction started by New, which every command enlists in. Of the methods here
    ''' only DB_do commits it, and it starts the next one straight away. Writes made through the
    ''' other methods therefore stay uncommitted until DB_do runs.
    ''' </summary>
    Public SQL_Transaction As SqlTransaction
    ''' <summary>
    ''' Shared, so it reflects the most recent constructor run in the process, not necessarily this
    ''' instance's connection.
    ''' </summary>
    Public Shared DB_OK As Boolean

    ''' <summary>
    ''' ANSI ini reader. It fills the space-padded string passed as lpReturnedString and returns the
    ''' number of characters copied, not counting the final null.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "Kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Returns nonzero on success; Put_Ini retries while it returns zero.
    ''' </summary>
    Private Declare Function WritePrivateProfileString Lib "Kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Shared root of the deployment share, read by New from Setup.Ini in the web root.
    ''' Get_System_Ini builds the path of the main ini file on top of it.
    ''' </summary>
    Public Shared Deploy_Share As String = ""

    ''' <summary>
    ''' Builds the page's database state in a fixed order: share path, then the connection string
    ''' read from the ini under that share, then opening the connection, then starting the
    ''' transaction.
    ''' </summary>
    Public Sub New()

        Try
            ' Must come first, because Get_SQL_ConnectionString reads all its settings through
            ' Get_System_Ini, which depends on Deploy_Share.
            Deploy_Share = Get_Ini("SOLMEREN-DP", "DeployShare", "", Server.MapPath("~") & "Setup.Ini")

            If SQL_Connection.State <> ConnectionState.Open Then
                ' Each step writes to the daily "SQL" log, so the log shows how far opening got
                ' before any failure.
                Log("SQL", "", "", "SQL Connection String, Setting ")
                SQL_Connection.ConnectionString = Get_SQL_ConnectionString()
                Log("SQL", "", "", "SQL Connection String, OK ")

                ' An empty connection string means the database is switched off: DB_OK becomes
                ' False and no transaction is begun.
                If SQL_Connection.ConnectionString <> "" Then
                    Log("SQL", "", "", "Open DB connection")
                    SQL_Connection.Open()
                    Log("SQL", "", "", "Open DB OK")
                    DB_OK = True
                    ' Every DB_ method enlists its commands in this transaction, so it has to
                    ' exist before any of them runs.
                    SQL_Transaction = SQL_Connection.BeginTransaction(IsolationLevel.Snapshot)
                Else
                    Log("SQL", "", "", "SQL Connection String, EMPTY ")
                    DB_OK = False
                End If
            End If
        Catch Ex As Exception
            ' Any failure on the way ends here, whether in the ini read, decryption, opening or
            ' BeginTransaction. The message and connection state are logged and DB_OK becomes
            ' False.
            Log("SQL", "", "", "DB open error " & Ex.Message)
            Log("SQL", "", "", "Connection status " & SQL_Connection.State.ToString)
            DB_OK = False
        End Try
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' literal; "it's" becomes
    ''' "it''s". Nothing is passed through unchanged and concatenates as an empty string, so a
    ''' missing value is stored as ''.
    ''' </summary>
    Private Shared Function SQL_Escape(ByVal Value As String) As String
        If Value Is Nothing Then Return Nothing
        Return Value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds a distinguished name for this machine by binding the rootDSE of the current domain
    ''' through COM and appending its defaultNamingContext. For example, machine PC01 in
    ''' DC=example,DC=com gives "CN=PC01,DC=example,DC=com".
    ''' </summary>
    Public Function Get_X500MachineName() As String


        Dim S As String = ""
        ' Preset so that any failure below returns an empty string.
        Get_X500MachineName = S
        Try
            Dim LDAP As Object
            ' A late-bound COM object, so the Get call below is resolved at run time.
            LDAP = GetObject("LDAP://rootDSE")
            S = "CN=" & Environment.MachineName & ","
            S = S + LDAP.Get("defaultNamingContext")
            Get_X500MachineName = S
        Catch ex As Exception
            Log("ERROR", Environment.MachineName, "", "Error gettting X500 machinename " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Appends one line to a daily log file under ~/log named after FileName, then removes old .log
    ''' files from that folder. Write errors are swallowed, so logging never throws to the caller.
    ''' </summary>
    Public Sub Log(ByVal FileName As String, ByVal From As String, ByVal Cert As String, ByVal Text As String)
        '0262-1
        Dim Path As String = "~/log/"
        Dim DT As DateTime = Now()
        ' Month and day are not zero-padded, so the third day of the first month produces a name
        ' ending ".1.3.log". There is one file per FileName per day.
        FileName = Path & FileName & " " & Year(DT).ToString & "." & Month(DT).ToString & "." & Day(Now()).ToString & ".log" '0254-1
        Dim LogFile As StreamWriter
        Try
            ' Append mode creates the file on the first write of the day and adds to it
            ' afterwards. The writer is closed straight after the line, so each call opens the
            ' file anew.
            LogFile = New StreamWriter(Server.MapPath(FileName), True)
            LogFile.NewLine = vbCrLf
            ' Each line holds the timestamp, From right-aligned in 20 columns, Cert in 45, and
            ' then the text. PadLeft never truncates, so longer values push the later columns out.
            LogFile.WriteLine(Now().ToString("yyyy-MM-dd HH:mm:ss") & " " & From.PadLeft(20, " ") & " " & Cert.PadLeft(45, " ") & "   -   " & Text)
            LogFile.Flush()
            LogFile.Close()
        Catch ex As Exception
        End Try
        ' Delete older logs.
        Try
            ' Cleanup runs on every call, whether or not the write above succeeded. Failures here
            ' are reported on the console only.
            Dim directoryInfo As New DirectoryInfo(Server.MapPath(Path))
            For Each fileInfo As FileInfo In directoryInfo.GetFiles
                ' Age comes from the creation time. Days > 10 removes files created 11 or more
                ' whole days ago, and And evaluates both conditions every time.
                If fileInfo.Extension.EndsWith(".log") And (Now() - fileInfo.CreationTime).Days > 10 Then
                    fileInfo.Delete()
                End If
            Next
        Catch ex As Exception
            Console.WriteLine(ex.Message) '0254
        End Try
    End Sub
    ''' <summary>
    ''' Path of the main schedule ini inside the deployment share: a share of \\srv\deploy gives
    ''' \\srv\deploy\Schedule\System.ini.
    ''' </summary>
    Public Function Get_System_Ini() As String
        Return Deploy_Share & "\Schedule\System.ini"

    End Function
    ''' <summary>
    ''' Reads one value through GetPrivateProfileString. It returns sDefValue when the key is absent
    ''' and an empty string when nothing is copied.
    ''' </summary>
    Public Function Get_Ini(ByVal sSection As String, ByVal sKeyName As String,
ByVal sDefValue As String, ByVal sInifile As String) As String
        ' input sSection - Section in ini file
        ' input sKeyName - Key to query
        ' input sDefValue - Value to default to if Key is not found
        ' input sInifile - Name of the ini file
        ' return Value of Key if found else return Default
        Dim sTmp As String
        Dim lRtn As Integer
        Dim sBuffer As String
        Dim iSize As Integer = 0

        Do
            ' Each pass allocates a new space-filled string 4096 characters larger than the last
            ' for the API to fill.
            iSize = iSize + 4096
            sBuffer = Space(iSize)          '  allocate some room
            iSize = Len(sBuffer)            '  Get amount of space actually allocated
            ' The API copies the value, or sDefValue when the key is absent, into sBuffer; lRtn is
            ' the length copied.
            lRtn = GetPrivateProfileString(sSection, sKeyName, sDefValue, sBuffer, iSize, sInifile) '0229-1
            If iSize + 2 > lRtn Or lRtn = 0 Then Exit Do
        Loop
        If lRtn > 0 Then
            ' Only the first lRtn characters are the value; the rest of the buffer is padding.
            sTmp = Left(sBuffer, lRtn)
        Else
            sTmp = ""
        End If
        ' Send it Back
        Get_Ini = sTmp
    End Function
    ''' <summary>
    ''' Lists the key names of one section. With lpKeyName passed as Nothing, the API writes all the
    ''' names into the buffer, each ended by a null character, with the whole list ended by one
    ''' more.
    ''' </summary>
    Function Get_Ini_Keys(ByVal sSection As String, ByRef Keys As System.Collections.Specialized.StringCollection,
        ByVal sDefValue As String, ByVal sInifile As String) As Integer
        ' GetPrivateProfileString is used to get the list of Keys within a section of an ini file:
        ' the value of lpKeyName is set to Null.

        ' input sSection - Section in ini file
        ' input Keys - Receives the key names
        ' input sDefValue - Value to default to if the section is not found
        ' input sInifile - Name of the ini file
        ' return Number of keys found
        Dim lRtn As Integer
        Dim sBuffer As String
        Dim iSize As Integer = 0

        ' The ByRef collection is emptied first, so afterwards it holds only this call's keys.
        Keys.Clear()
        Dim Tmp As String
        Dim Index As Integer
        Dim Keys_Count As Integer
        Do
            iSize = iSize + 4096
            sBuffer = Space(iSize)          '  allocate some room
            iSize = Len(sBuffer)            '  Get amount of space actually allocated
            lRtn = GetPrivateProfileString(sSection, vbNullString, sDefValue, sBuffer, iSize, sInifile)
            ' A list that did not fit comes back as iSize-2 characters. With iSize 4096 and lRtn
            ' 4094 the exit test fails, and the next pass retries with 8192.
            If lRtn + 2 < iSize Or lRtn = 0 Then Exit Do
        Loop
        If lRtn > 0 Then
            Tmp = ""
            Keys_Count = 0
            ' Splits on null characters. Keys A and BC give "A\0BC\0\0" with lRtn 5: the nulls at
            ' indexes 1 and 4 add "A" and "BC". The null at index 5 adds nothing because Index is
            ' not below lRtn, so the count is 2.
            For Index = 0 To lRtn
                If sBuffer.Chars(Index) <> vbNullChar Then
                    Tmp = Tmp & sBuffer.Chars(Index)
                Else
                    ' Stops the list's final terminator from adding an empty name.
                    If Index < lRtn Then
                        Keys.Add(Tmp)
                        Tmp = ""
                        Keys_Count = Keys_Count + 1
                    End If
                End If
            Next
            Get_Ini_Keys = Keys_Count
        Else
            Get_Ini_Keys = 0
        End If
    End Function

    ''' <summary>
    ''' Works like Get_Ini_Keys, but passes both section and key as Nothing, which makes the API
    ''' return the names of every section. The retry, split and count work the same way.
    ''' </summary>
    Function Get_Ini_Sections(ByRef Sections As System.Collections.Specialized.StringCollection, ByVal sInifile As String) As Integer
        Dim lRtn As Integer
        Dim sBuffer As String
        Dim iSize As Integer = 0

        ' Emptied first, so an ini file with no sections leaves the collection empty and returns
        ' 0.
        Sections.Clear()
        Dim Tmp As String
        Dim Index As Integer
        Dim Section_Count As Integer
        Do
            iSize = iSize + 4096
            sBuffer = Space(iSize) '  allocate some room
            iSize = Len(sBuffer) '  Get amount of space actually allocated
            lRtn = GetPrivateProfileString(vbNullString, vbNullString, vbNullString, sBuffer, iSize, sInifile)
            If lRtn + 2 < iSize Or lRtn = 0 Then Exit Do
        Loop
        If lRtn > 0 Then
            Tmp = ""
            Section_Count = 0
            For Index = 0 To lRtn
                If sBuffer.Chars(Index) <> vbNullChar Then
                    Tmp = Tmp & sBuffer.Chars(Index)
                Else
                    If Index < lRtn Then
                        Sections.Add(Tmp)
                        Tmp = ""
                        Section_Count = Section_Count + 1
                    End If
                End If
            Next
            Get_Ini_Sections = Section_Count
        Else
            Get_Ini_Sections = 0
        End If

    End Function
    ''' <summary>
    ''' Reads instance, database, user and encrypted password from the Deploy-Product-Information
    ''' section of System.ini, each with its own default, and builds a SQL Server login connection
    ''' string.
    ''' </summary>
    Public Function Get_SQL_ConnectionString() As String

        Dim S As String
        Dim SQL_Instance, SQL_Password, SQL_DB, SQL_UserName As String
        Dim Decrypted_SQL_Password As String

        SQL_Instance = Get_Ini("Deploy-Product-Information", "SQL_Instance", "localhost", Get_System_Ini())
        SQL_DB = Get_Ini("Deploy-Product-Information", "SQL_DB", "SOLMEREN-Deploy", Get_System_Ini())
        SQL_UserName = Get_Ini("Deploy-Product-Information", "SQL_UserName", "SOLMEREN-Deploy", Get_System_Ini())
        SQL_Password = Get_Ini("Deploy-Product-Information", "SQL_Password", "SOLMEREN-Deploy", Get_System_Ini())
        ' The stored password is decrypted with a fixed key. A decrypted value of "0" is treated
        ' as "no database configured".
        Decrypted_SQL_Password = Crypto.cTripleDES.DecryptTripleDES(SQL_Password, "<SQL_PASSWORD_KEY>")
        If Decrypted_SQL_Password = "0" Then

            ' An empty result makes New skip opening the connection and set DB_OK to False.
            S = ""
        Else

            ' Uses SQL Server authentication with a user id and password instead of Windows
            ' authentication; the database named in the ini becomes the default catalog.
            S = "server=" & SQL_Instance & ";integrated security=no;User ID=" & SQL_UserName & ";Password=" & Decrypted_SQL_Password & ";database=" & SQL_DB

        End If
        Return S
    End Function
    ''' <summary>
    ''' Runs a list of statements as one batch inside the current transaction and returns column 0
    ''' of every row of the first result set, as text. Whatever happens, the transaction is then
    ''' committed and a new one begun, so this is where work queued through the other DB_ methods
    ''' becomes permanent.
    ''' </summary>
    Public Function DB_do(ByVal The_Sql As System.Collections.Specialized.StringCollection) As System.Collections.Specialized.StringCollection

        Dim E As StringEnumerator
        Dim Sql_Line As String
        Dim The_Result As New StringCollection

        The_Result.Clear()

        Dim SQL As String
        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim SQL_DataReader As SqlDataReader

        ' Every line is prefixed with ";", so lines "A" and "B" become ";A;B". SQL starts as
        ' Nothing, which concatenates as empty.
        E = The_Sql.GetEnumerator
        While E.MoveNext
            Sql_Line = E.Current
            SQL = SQL & ";" & Sql_Line
        End While

        Try

            SQL_Command.Transaction = SQL_Transaction   '0272
            SQL_Command.CommandText = SQL
            SQL_DataReader = SQL_Command.ExecuteReader()

            ' Only the first result set is read. A NULL in column 0 makes CStr throw, which ends
            ' reading and adds the error text.
            While SQL_DataReader.Read
                The_Result.Add(CStr(SQL_DataReader(0)))
            End While
            SQL_DataReader.Close()

        Catch ex As Exception
            ' The error message becomes the last item of the result, after any rows already read.
            The_Result.Add(ex.Message)
            If SQL_DataReader IsNot Nothing Then SQL_DataReader.Close()
        End Try
        ' Runs after success and after failure alike. Until it runs, statements from earlier DB_
        ' calls on this page stay pending.
        SQL_Transaction.Commit()
        ' Opened at once so the next command has a transaction to enlist in.
        SQL_Transaction = SQL_Connection.BeginTransaction(IsolationLevel.Snapshot)  '0319
        Return The_Result

    End Function

    ''' <summary>
    ''' Records a certificate for a system. The system row is touched first, then the certificate is
    ''' looked up by Serial. An existing certificate's id is returned without updating its fields;
    ''' only an unknown serial is written and read back. Returns -1 on failure.
    ''' </summary>
    Public Function DB_DO_Certificate(ByVal SystemName As String, ByVal Serial As String, ByVal Subject As String, ByVal Revoked As Boolean, ByVal Issuer As String, ByVal Issued As DateTime,
ByVal ValidFrom As Date, ByVal ValidTo As Date) As Integer
        '0227
        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim SQL As String = ""
        Dim Certificates_ID As Integer = -1
        Dim SQL_DataReader As SqlDataReader

        Dim Systems_ID As Integer = -1
        ' Revoked as "0" or "1" text for the UPDATE half of the statement.
        Dim RevokeString As String = "0"
        If Revoked = True Then RevokeString = "1"

        ' A basic DB_Do_System call. It stamps Last_ScanTime and, when the name is new, creates
        ' the Systems row together with a Purchases row.
        Systems_ID = DB_Do_System(True, SystemName, Nothing)

        Try
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = "Select Certificates_ID FROM [Certificates] WHERE Serial='" & SQL_Escape(Serial) & "'"
            SQL_DataReader = SQL_Command.ExecuteReader()
            ' If several rows share a serial, the last one read wins.
            While SQL_DataReader.Read
                Certificates_ID = CInt(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()
        Catch ex1 As Exception
            ' A failed lookup counts as "not found" and falls through to the write.
            Certificates_ID = -1
        End Try

        ' Only an unknown serial gets here, so the UPDATE half normally changes no row and
        ' @@ROWCOUNT=0 lets the INSERT half add it.
        If Certificates_ID = -1 Then
            Try
                ' The format quotes its colons, so the time separator is always ":" regardless of
                ' the server's culture settings.
                SQL = "UPDATE [Certificates] SET Systems_ID='" & Systems_ID.ToString &
                    "',Subject='" & SQL_Escape(Subject) & "',Revoked='" & RevokeString & "',Issuer='" & SQL_Escape(Issuer) & "',Issued='" & Issued.ToString("yyyy-MM-dd HH':'mm':'ss") &
                    "',ValidFrom='" & ValidFrom.ToString("yyyy-MM-dd HH':'mm':'ss") & "',ValidTo='" & ValidTo.ToString("yyyy-MM-dd HH':'mm':'ss") & "'  WHERE Serial='" & SQL_Escape(Serial) & "'" &
                    " IF @@ROWCOUNT=0 " &
                    "INSERT INTO Certificates (Systems_ID, Serial, Subject, Revoked, Issuer, Issued, ValidFrom, ValidTo)VALUES ('" & Systems_ID.ToString & "','" & SQL_Escape(Serial) & "','" & SQL_Escape(Subject) & "','" & Revoked.ToString &
                     "','" & SQL_Escape(Issuer) & "','" & Issued.ToString("yyyy-MM-dd HH':'mm':'ss") & "','" & ValidFrom.ToString("yyyy-MM-dd HH':'mm':'ss") & "','" & ValidTo.ToString("yyyy-MM-dd HH':'mm':'ss") & "')"
                SQL_Command.Transaction = SQL_Transaction
                SQL_Command.CommandText = SQL
                SQL_DataReader = SQL_Command.ExecuteReader()
                While SQL_DataReader.Read
                End While
                SQL_DataReader.Close()


                '0282 After the UpdateInsert get the last id of the record
                SQL_Command.Transaction = SQL_Transaction
                ' The id is read back by serial because the combined UPDATE/INSERT returns no
                ' rows.
                SQL_Command.CommandText = "SELECT Certificates_ID FROM [Certificates] WHERE Serial='" & SQL_Escape(Serial) & "'"
                SQL_DataReader = SQL_Command.ExecuteReader()
                While SQL_DataReader.Read
                    Certificates_ID = CInt(SQL_DataReader(0))
                End While
                SQL_DataReader.Close()
            Catch ex As Exception
                Log("SQL", SystemName, SystemName, "DB_DO_Certificate Error: " & ex.Message) '0252-1
                Certificates_ID = -1
            End Try
        End If
        Return Certificates_ID

    End Function

    ''' <summary>
    ''' Returns the id of the manufacturer with this exact name, inserting the name first when it is
    ''' not there yet; -1 on failure. A Nothing name is looked up and stored as an empty string.
    ''' </summary>
    Public Function DB_DO_Manufacturer(ByVal Manufacturer_Name As String) As Integer
        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim SQL As String = ""
        Dim Manufacturers_ID As Integer = -1
        Dim SQL_DataReader As SqlDataReader

        'Add Manufacturer record
        Try
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = "SELECT Manufacturers_ID FROM [Manufacturers] WHERE Manufacturer_Name='" & SQL_Escape(Manufacturer_Name) & "'"
            SQL_DataReader = SQL_Command.ExecuteReader()
            ' With duplicate names, the last row read supplies the id.
            While SQL_DataReader.Read
                Manufacturers_ID = CInt(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()
        Catch ex As Exception
            ' A failed SELECT is treated as not found and leads to an insert attempt.
            Manufacturers_ID = -1
        End Try

        If Manufacturers_ID = -1 Then
            Try
                SQL = "INSERT INTO Manufacturers (Manufacturer_Name) VALUES ('" & SQL_Escape(Manufacturer_Name) & "')"
                SQL_Command.Transaction = SQL_Transaction
                SQL_Command.CommandText = SQL
                SQL_DataReader = SQL_Command.ExecuteReader()
                While SQL_DataReader.Read
                End While
                SQL_DataReader.Close()


                '0282 After the UpdateInsert get the last id of the record
                SQL_Command.Transaction = SQL_Transaction
                ' The new id is read back by name rather than taken from the insert.
                SQL_Command.CommandText = "SELECT Manufacturers_ID FROM [Manufacturers] WHERE Manufacturer_Name='" & SQL_Escape(Manufacturer_Name) & "'"
                SQL_DataReader = SQL_Command.ExecuteReader()
                While SQL_DataReader.Read
                    Manufacturers_ID = CInt(SQL_DataReader(0))
                End While
                SQL_DataReader.Close()
            Catch ex As Exception
                Manufacturers_ID = -1
            End Try
        End If

        Return Manufacturers_ID

    End Function
    ''' <summary>
    ''' Returns the id of the OperatingSystems row matching all five values, inserting that row when
    ''' it is missing; -1 if anything throws.
    ''' </summary>
    Public Function DB_DO_OperatingSystem(ByVal OSName As String, ServicePack As String, OSArchitecture As String, OSVersion As String, OSReleaseID As String) As Integer
        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim OperatingSystem_ID As Integer = -1
        Dim SQL_DataReader As SqlDataReader
        ' Held as text starting at "0"; the comparison below converts it to a number. "0" means
        ' nothing was found, while a read value such as "17" is kept and returned as 17.
        Dim OperatingSystems_ID_Value As String = 0

        Try
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = "SELECT OperatingSystems_ID FROM [OperatingSystems] WHERE OsName='" & SQL_Escape(OSName) &
                "' AND ServicePack='" & SQL_Escape(ServicePack) & "' AND OSArchitecture='" & SQL_Escape(OSArchitecture) &
                    "' AND OSVersion='" & SQL_Escape(OSVersion) & "' AND OSReleaseID='" & SQL_Escape(OSReleaseID) & "'"
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                OperatingSystems_ID_Value = SQL_DataReader(0)
            End While
            SQL_DataReader.Close()
            ' Insert only when no match was read.
            If OperatingSystems_ID_Value < 1 Then
                Dim insert_sql As String =
                                    "INSERT INTO OperatingSystems (OSName,ServicePack, OSArchitecture, OSVersion, OSReleaseID) VALUES ('" & SQL_Escape(OSName) &
                                    "','" & SQL_Escape(ServicePack) & "','" & SQL_Escape(OSArchitecture) & "','" & SQL_Escape(OSVersion) & "','" & SQL_Escape(OSReleaseID) & "')"
                SQL_Command.Transaction = SQL_Transaction
                SQL_Command.CommandText = insert_sql
                SQL_DataReader = SQL_Command.ExecuteReader()
                While SQL_DataReader.Read
                End While
                SQL_DataReader.Close()
                SQL_Command.Transaction = SQL_Transaction
                SQL_Command.CommandText = "SELECT OperatingSystems_ID FROM [OperatingSystems] WHERE OsName='" & SQL_Escape(OSName) &
                "' AND ServicePack='" & SQL_Escape(ServicePack) & "' AND OSArchitecture='" & SQL_Escape(OSArchitecture) &
                    "' AND OSVersion='" & SQL_Escape(OSVersion) & "' AND OSReleaseID='" & SQL_Escape(OSReleaseID) & "'"
                SQL_DataReader = SQL_Command.ExecuteReader()
                While SQL_DataReader.Read
                    OperatingSystems_ID_Value = SQL_DataReader(0)
                End While
                SQL_DataReader.Close()
            End If
            ' If the row still cannot be read back after the insert, the value is still "0" and
            ' the result is 0, not -1.
            OperatingSystem_ID = CInt(OperatingSystems_ID_Value)
        Catch ex As Exception
            ' Errors here go to the console, not to the log file.
            Console.WriteLine("DB_DO_OperatingSystems: " & ex.Message)
            OperatingSystem_ID = -1
        End Try
        Return OperatingSystem_ID
    End Function

    ''' <summary>
    ''' Upserts the Systems row for SystemName and returns its Systems_ID, or -1 on failure. Basic
    ''' only refreshes Last_ScanTime. Otherwise every scalar field of System_Rec is written after
    ''' its manufacturer and operating system are turned into ids.
    ''' </summary>
    Public Function DB_Do_System(ByVal Basic As Boolean, ByVal SystemName As String, ByVal System_Rec As System_Rec_Type) As Integer
        Dim Systems_ID As Integer = -1

        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim SQL_DataReader As SqlDataReader
        Dim SQL As String
        Dim ManufacturerID_String As String
        Dim OperatingSystems_ID_String As String

        ' Basic scan
        If Basic = True Then
            ' When no row has the name, a Purchases row is inserted first with a fixed purchaser
            ' text, 1 unit, cost 0 and 36 months of warranty. @@IDENTITY then hands its new key to
            ' the Systems insert, so each new system gets its own purchase record. First_ScanTime
            ' and Last_ScanTime both start at now.
            SQL = "UPDATE [Systems] SET Last_ScanTime='" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "' " & "WHERE SystemName = '" & SQL_Escape(SystemName) & "'" & " " & "IF @@ROWCOUNT=0 " & "Begin " & "INSERT INTO Purchases (Date, Purchaser, Units, CostTotal, WarrantyMonths) " & "VALUES ('" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "' , " & "'SOLMEREN-Deploy Scan','1','0','36')" & "INSERT INTO Systems (Purchases_ID, SystemName,First_ScanTime,Last_ScanTime) " & "VALUES (@@IDENTITY,'" & SQL_Escape(SystemName) & "','" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "','" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "') End"

        Else
            'complete scan (and basic scan)
            ManufacturerID_String = DB_DO_Manufacturer(System_Rec.Manufacturer_Name)
            OperatingSystems_ID_String = DB_DO_OperatingSystem(System_Rec.OperatingSystem, System_Rec.ServicePack, System_Rec.OSArchitecture, System_Rec.OSVersion, System_Rec.OSReleaseID)
            If System_Rec.AD_Description = "MISSING" Then
                ' Keeps the description already stored; a system not yet in the table gets an
                ' empty one.
                System_Rec.AD_Description = DB_Get_AD_Description(SystemName)
            End If

            ' Same update-or-insert pattern as the basic branch, but with every column in both
            ' halves, so a rescan overwrites all stored values and keeps First_ScanTime.
            SQL = "UPDATE [Systems] SET ChassisType='" & SQL_Escape(System_Rec.ChassisType) & "',OS_Description='" & SQL_Escape(System_Rec.OS_Description) & "',AD_Description='" & SQL_Escape(System_Rec.AD_Description) &
            "',DomainRole='" & SQL_Escape(System_Rec.DomainRole) & "',Manufacturers_ID='" & ManufacturerID_String & "',OperatingSystems_ID ='" & OperatingSystems_ID_String & "',Serial='" & SQL_Escape(System_Rec.Serial) & "',ProductKey='" & SQL_Escape(System_Rec.ProductKey) &
            "',ProductKeyOEM='" & SQL_Escape(System_Rec.ProductKeyOEM) & "',Model='" & SQL_Escape(System_Rec.Model) & "',IEVersion='" & SQL_Escape(System_Rec.IEVersion) &
            "',Version='" & SQL_Escape(System_Rec.Version) & "',Memory='" & SQL_Escape(System_Rec.Memory) & "',MemoryMax='" & SQL_Escape(System_Rec.MemoryMax) & "',MemoryBanks='" & SQL_Escape(System_Rec.MemoryBanks) & "',MemoryBanks_Used='" & SQL_Escape(System_Rec.MemoryBanks_Used) & "',MemoryBanks_Free='" & SQL_Escape(System_Rec.MemoryBanks_Free) &
            "',OperatingSystem='" & SQL_Escape(System_Rec.OperatingSystem) & "',OSArchitecture='" & SQL_Escape(System_Rec.OSArchitecture) & "',OSVersion='" & SQL_Escape(System_Rec.OSVersion) &
            "',OSReleaseID='" & SQL_Escape(System_Rec.OSReleaseID) & "',ServicePack='" & SQL_Escape(System_Rec.ServicePack) & "',Last_ScanTime='" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") &
            "' WHERE SystemName = '" & SQL_Escape(SystemName) & "' " &
            "IF @@ROWCOUNT=0 " & "Begin " & "INSERT INTO Purchases (Date, Purchaser, Units, CostTotal, WarrantyMonths) " & "VALUES ('" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "' , '" & "SOLMEREN-Deploy Scan','1','0','36')" & "INSERT INTO Systems (Purchases_ID, SystemName,ChassisType,OS_Description,AD_Description,DomainRole,Manufacturers_ID,OperatingSystems_ID,Serial,ProductKey," &
                    "ProductKeyOEM,Model,IEVersion,Version,Memory,MemoryMax,MemoryBanks,MemoryBanks_Used,MemoryBanks_Free,OperatingSystem,OSArchitecture,OSVersion,OSReleaseID,ServicePack,First_ScanTime,Last_ScanTime) VALUES (@@IDENTITY,'" & SQL_Escape(SystemName) & "','" & SQL_Escape(System_Rec.ChassisType) & "','" &
                    SQL_Escape(System_Rec.OS_Description) & "','" & SQL_Escape(System_Rec.AD_Description) & "','" & SQL_Escape(System_Rec.DomainRole) & "','" & ManufacturerID_String & "','" & OperatingSystems_ID_String & "','" & SQL_Escape(System_Rec.Serial) & "','" & SQL_Escape(System_Rec.ProductKey) & "','" & SQL_Escape(System_Rec.ProductKeyOEM) & "','" & SQL_Escape(System_Rec.Model) & "','" &
                    SQL_Escape(System_Rec.IEVersion) & "','" & SQL_Escape(System_Rec.Version) & "','" & SQL_Escape(System_Rec.Memory) & "','" & SQL_Escape(System_Rec.MemoryMax) & "','" & SQL_Escape(System_Rec.MemoryBanks) & "','" & SQL_Escape(System_Rec.MemoryBanks_Used) & "','" & SQL_Escape(System_Rec.MemoryBanks_Free) & "','" & SQL_Escape(System_Rec.OperatingSystem) & "','" & SQL_Escape(System_Rec.OSArchitecture) & "','" & SQL_Escape(System_Rec.OSVersion) & "','" & SQL_Escape(System_Rec.OSReleaseID) & "','" &
                    SQL_Escape(System_Rec.ServicePack) & "','" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "','" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "') End"
        End If 'Basic
        Try
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = SQL
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
            End While
            SQL_DataReader.Close()
            SQL_Command.Transaction = SQL_Transaction
            ' The id is read back by name in both branches.
            SQL_Command.CommandText = "Select Systems_ID FROM Systems WHERE SystemName = '" & SQL_Escape(SystemName) & "'"
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                Systems_ID = CInt(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()

        Catch ex As Exception
            ' Both the statement text and the message go to the SQL log, so a failure can be
            ' matched to its data.
            Log("SQL", SystemName, SystemName, "DB_DO_Systems error " & SQL) '0268
            Log("SQL", SystemName, SystemName, "DB_DO_Systems error " & ex.Message) '0268
            Console.WriteLine("DB_DO_Systems: " & SQL)
            Console.WriteLine("DB_DO_Systems: " & ex.Message)
            Systems_ID = -1
        End Try

        DB_Do_System = Systems_ID

    End Function

    ''' <summary>
    ''' Fresh software record with every text field empty, ids 0 and both flags "0". None of its
    ''' fields then concatenates into SQL as Nothing or as a null character.
    ''' </summary>
    Public Function Empty_Software_Rec() As SW_Rec_Type
        Dim SW As New SW_Rec_Type
        SW.Profile = ""
        SW.Manufacturers_ID = 0
        SW.Software_ID = 0
        SW.Systems_Software_ID = 0
        SW.ParentName = ""
        SW.ProductCode = ""
        SW.Publisher = ""
        SW.DisplayName = ""
        SW.DisplayVersion = ""
        SW.InstallDate = ""
        SW.InstallLocation = ""
        SW.InstallSource = ""
        SW.LocalInstallSource = ""
        SW.UninstallString = ""
        SW.IsUpdate = "0"
        SW.IsSystemComponent = "0"

        Return SW
    End Function

    ''' <summary>
    ''' Marks every software and update link of a system inactive. Run it before storing a software
    ''' scan. DB_Do_Systems_Software and DB_Do_Systems_Software_Updates set Active back to '1' for
    ''' each item they write, so afterwards only items found in the latest scan are active. Returns
    ''' False if either update throws.
    ''' </summary>
    Public Function DB_Deactivate_All_Software(ByVal System_ID As Integer) As Boolean

        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim SQL_DataReader As SqlDataReader
        Dim sSql As String
        DB_Deactivate_All_Software = True
        Try
            'Deactivate all WU and SW in Systems_Software
            sSql = "UPDATE Systems_Software SET Active='0' " &
                "WHERE Systems_Id = '" & System_ID.ToString & "'"
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = sSql
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                Console.WriteLine(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()

            'Deactivate all WU in Systems_Software_Updates
            sSql = "UPDATE Systems_Software_Updates SET Active='0' " &
                "WHERE Systems_Id = '" & System_ID.ToString & "'"
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = sSql
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
            End While
            SQL_DataReader.Close()


        Catch ex As Exception
            Console.WriteLine("DB_Deactivate_All_Software: " & ex.Message)
            DB_Deactivate_All_Software = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Software_ID for the product identified by ProductCode, DisplayName and
    ''' DisplayVersion. A known product is returned as it is. For an unknown one, the publisher is
    ''' first added to Manufacturers, then the product is upserted and read back. Returns -1 when a
    ''' lookup or the write fails.
    ''' </summary>
    Public Function DB_Do_Software(ByVal SW As SW_Rec_Type) As Integer
        'Write Software to DB (name and version)

        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim SQL As String
        Dim Software_ID As Integer = -1
        Dim SQL_DataReader As SqlDataReader

        'Add Software record with Producecode and displayname in new Software table
        Try
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = "Select Software_ID FROM Software WHERE ProductCode='" & SQL_Escape(SW.ProductCode) & "' AND DisplayName='" & SQL_Escape(SW.DisplayName) & "' AND DisplayVersion='" & SQL_Escape(SW.DisplayVersion) & "'"
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                Software_ID = CInt(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()
        Catch ex As Exception
            Log("inv_sw", " ", " ", "DB_DO_Software, Select Sw error: " & ex.Message) '0072
            ' An error in the lookup returns at once, without attempting an insert.
            Return -1
        End Try

        If Software_ID = -1 Then '0072-1
            Try
                ' Any error from this insert is ignored; the next SELECT looks the publisher up by
                ' name either way.
                SQL_Command.CommandText = "INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SW.Publisher) & "')"
                SQL_Command.Transaction = SQL_Transaction
                SQL_DataReader = SQL_Command.ExecuteReader()
                While SQL_DataReader.Read
                End While
                SQL_DataReader.Close()
            Catch ex As Exception
            End Try


            Try
                SQL_Command.Transaction = SQL_Transaction
                SQL_Command.CommandText = "Select Manufacturers_ID FROM Manufacturers WHERE Manufacturer_NAME='" & SQL_Escape(SW.Publisher) & "'"
                SQL_DataReader = SQL_Command.ExecuteReader()
                While SQL_DataReader.Read
                    ' Replaces the caller's Manufacturers_ID only when a row is found. Otherwise
                    ' the value passed in is used, which is 0 for a record from
                    ' Empty_Software_Rec.
                    SW.Manufacturers_ID = CInt(SQL_DataReader(0))
                End While
                SQL_DataReader.Close()
            Catch ex As Exception
                Log("inv_sw", " ", " ", "DB_DO_Software, Manufacturer not found: " & ex.Message) '0072
            End Try
            Try
                ' The UPDATE half only touches an existing row with the same three key values.
                ' Normally there is none at this point, so the INSERT half runs.
                SQL = "UPDATE Software SET Manufacturers_ID='" & SW.Manufacturers_ID.ToString & "',UninstallString='" & SQL_Escape(SW.UninstallString) & "',IsUpdate='" & SW.IsUpdate & "',IsSystemComponent='" & SW.IsSystemComponent & "' " &
                            " WHERE (ProductCode='" & SQL_Escape(SW.ProductCode) & "' AND DisplayName='" & SQL_Escape(SW.DisplayName) & "' AND DisplayVersion='" & SQL_Escape(SW.DisplayVersion) & "') " &
                            " IF @@ROWCOUNT=0 " &
                            " INSERT INTO Software (Manufacturers_ID,ProductCode,DisplayName,DisplayVersion,UninstallString,IsUpdate,IsSystemComponent) " &
                            " VALUES ('" & SW.Manufacturers_ID.ToString & "','" & SQL_Escape(SW.ProductCode) & "','" & SQL_Escape(SW.DisplayName) & "','" & SQL_Escape(SW.DisplayVersion) & "','" & SQL_Escape(SW.UninstallString) & "','" & SW.IsUpdate & "','" & SW.IsSystemComponent & "')"

                SQL_Command.Transaction = SQL_Transaction
                SQL_Command.CommandText = SQL
                SQL_DataReader = SQL_Command.ExecuteReader()
                While SQL_DataReader.Read
                End While
                SQL_DataReader.Close()

                '0282 After the UpdateInsert get the last id of the record
                SQL_Command.Transaction = SQL_Transaction
                SQL_Command.CommandText = "Select Software_ID FROM Software WHERE ProductCode='" & SQL_Escape(SW.ProductCode) & "' AND DisplayName='" & SQL_Escape(SW.DisplayName) & "' AND DisplayVersion='" & SQL_Escape(SW.DisplayVersion) & "'"
                SQL_DataReader = SQL_Command.ExecuteReader()
                While SQL_DataReader.Read
                    Software_ID = CInt(SQL_DataReader(0))
                End While
                SQL_DataReader.Close()
            Catch ex As Exception
                Log("inv_sw", "", "", "DB_DO_Software: " & ex.Message)
                Return -1
            End Try
        End If

        DB_Do_Software = Software_ID

    End Function

    ''' <summary>
    ''' Upserts the link between a system and a Software row, keyed by Systems_ID and
    ''' SW.Software_ID, marking it active and refreshing Last_ScanTime. Returns the link id, -1 if
    ''' it cannot be read back, or 0 if an error is thrown.
    ''' </summary>
    Public Function DB_Do_Systems_Software(ByVal SW As SW_Rec_Type, ByVal Systems_ID As Integer) As Integer

        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim Systems_Software_ID As New Integer
        Systems_Software_ID = -1
        If SW.Profile <> "" Then
            ' Replace is case-sensitive, so only this exact spelling is removed.
            SW.Profile = SW.Profile.Replace("\NTUser.Dat", "") '0121
            If SW.Profile.LastIndexOf("\") <> -1 Then
                ' Keeps the text after the last backslash, which is the profile folder name.
                SW.Profile = SW.Profile.Substring(SW.Profile.LastIndexOf("\") + 1) '0202
            End If
        End If

        'date conversion
        Dim myDate As Date
        Dim mydateFormat As String
        mydateFormat = "yyyyMMdd"
        ' An eight-digit year-month-day string passes and is stored as given. Anything else,
        ' including Nothing or an empty string, is stored as empty.
        If Date.TryParseExact(SW.InstallDate, mydateFormat, New System.Globalization.CultureInfo("en-US"),
            System.Globalization.DateTimeStyles.None,
            myDate) = False Then
            SW.InstallDate = ""
        End If

        Dim SQL As String
        Dim SQL_DataReader As SqlDataReader
        Try
            'Do the real update/insert with data.
            SQL = "UPDATE Systems_Software SET Last_ScanTime='" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "',InstallDate='" & SQL_Escape(SW.InstallDate) & "',InstallLocation='" & SQL_Escape(SW.InstallLocation) & "',InstallSource='" & SQL_Escape(SW.InstallSource) & "',LocalInstallSource='" & SQL_Escape(SW.LocalInstallSource) & "',UninstallString='" & SQL_Escape(SW.UninstallString) & "',Profile='" & SQL_Escape(SW.Profile) & "',Active='1' " &
                 " WHERE (Systems_ID='" & Systems_ID.ToString & "' AND Software_ID='" & SW.Software_ID.ToString & "') " &
                 " IF @@ROWCOUNT=0 " &
                 " INSERT INTO Systems_Software (Systems_ID,Software_ID,First_ScanTime,Last_ScanTime,InstallDate,InstallLocation,InstallSource,LocalInstallSource,UninstallString,Profile,Active) " &
                 " VALUES ('" & Systems_ID.ToString & "','" & SW.Software_ID.ToString & "','" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "','" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "','" & SQL_Escape(SW.InstallDate) & "','" & SQL_Escape(SW.InstallLocation) & "','" & SQL_Escape(SW.InstallSource) & "','" & SQL_Escape(SW.LocalInstallSource) & "','" & SQL_Escape(SW.UninstallString) & "','" & SQL_Escape(SW.Profile) & "','" & "1" & "' )"
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = SQL
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                Console.WriteLine(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()

            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = "Select Systems_Software_ID FROM Systems_Software WHERE Systems_ID='" & Systems_ID.ToString & "' AND Software_ID='" & SW.Software_ID.ToString & "'"
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                Systems_Software_ID = CInt(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()

            ' The result is set only on success. On an error the function returns its default
            ' value of 0.
            DB_Do_Systems_Software = Systems_Software_ID

        Catch ex As Exception
            Console.WriteLine("DB_DO_Systems_Software: " & ex.Message)
            Systems_Software_ID = 0
        End Try

    End Function

    ''' <summary>
    ''' Upserts the link between a system and an installed update, tied to the Systems_Software row
    ''' of the update's parent product. When the parent has no link on this system, it is first
    ''' created as a system component, so the update always has a parent link to point at. Returns
    ''' the update link id, or -1.
    ''' </summary>
    Public Function DB_Do_Systems_Software_Updates(ByVal SW As SW_Rec_Type,
            ByVal Systems_ID As Integer) As Integer

        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        ' As New Integer starts these at 0, which the code below reads as "not found".
        Dim Systems_Software_Updates_ID, Software_ID, Systems_Software_ID As New Integer
        Systems_Software_Updates_ID = -1

        If SW.Profile <> "" Then
            SW.Profile = SW.Profile.Replace("\NTUser.Dat", "") '0121
            If SW.Profile.LastIndexOf("\") <> -1 Then
                SW.Profile = SW.Profile.Substring(SW.Profile.LastIndexOf("\") + 1) '0202
            End If
        End If
        'date conversion
        Dim myDate As Date
        Dim mydateFormat As String
        mydateFormat = "yyyyMMdd"
        If Date.TryParseExact(SW.InstallDate, mydateFormat, New System.Globalization.CultureInfo("en-US"),
            System.Globalization.DateTimeStyles.None,
            myDate) = False Then
            SW.InstallDate = ""
        End If


        Dim Sw_Rec As New SW_Rec_Type
        Dim sSql As String
        Dim SQL_DataReader As SqlDataReader

        Try
            'Find the parent Software
            SQL_Command.Transaction = SQL_Transaction
            ' Matches ParentName against either DisplayName or ProductCode; with several matches,
            ' the last one read wins.
            SQL_Command.CommandText = "Select Software_ID FROM Software WHERE DisplayName='" & SQL_Escape(SW.ParentName) & "' OR ProductCode='" & SQL_Escape(SW.ParentName) & "'"
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                Software_ID = CInt(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()

            'find the parent in systems_software
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = "Select Systems_Software_ID FROM Systems_Software WHERE Software_ID='" &
                Software_ID.ToString & "' AND Systems_ID='" & Systems_ID.ToString & "'"
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                Systems_Software_ID = CInt(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()
            'didn't find the parent add it as a system component
            If Systems_Software_ID = 0 Then
                Sw_Rec = Empty_Software_Rec()
                Sw_Rec.Manufacturers_ID = SW.Manufacturers_ID
                Sw_Rec.IsSystemComponent = "1"
                Sw_Rec.DisplayName = SW.ParentName
                ' A Software row for the parent is created only when none exists at all; an
                ' existing one is reused with just a new system link.
                If Software_ID = 0 Then Software_ID = DB_Do_Software(Sw_Rec)
                Sw_Rec.Software_ID = Software_ID
                ' The new link id becomes the parent link that the update row points at.
                Systems_Software_ID = DB_Do_Systems_Software(Sw_Rec, Systems_ID)
            End If
            ' Keyed by system, the update's own Software_ID and the parent link. ParentSoftware_ID
            ' is written only by the INSERT half, and Active is set back to '1' on both paths.
            sSql = "UPDATE Systems_Software_Updates SET Last_ScanTime='" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") &
                    "',InstallDate='" & SQL_Escape(SW.InstallDate) & "',InstallLocation='" & SQL_Escape(SW.InstallLocation) & "',InstallSource='" & SQL_Escape(SW.InstallSource) &
                    "',LocalInstallSource='" & SQL_Escape(SW.LocalInstallSource) & "',UninstallString='" & SQL_Escape(SW.UninstallString) & "',Profile='" & SQL_Escape(SW.Profile) &
                    "',Active='1' " &
                    " WHERE (Systems_ID='" & Systems_ID.ToString & "' AND Software_ID='" & SW.Software_ID.ToString & "' AND Systems_Software_ID='" & Systems_Software_ID.ToString & "') " &
                    " IF @@ROWCOUNT=0 " &
                    " INSERT INTO Systems_Software_Updates (Systems_ID,Software_ID,ParentSoftware_ID,Systems_Software_ID,First_ScanTime,Last_ScanTime,InstallDate,InstallLocation,InstallSource,LocalInstallSource,UninstallString,Profile,Active) " &
                    " VALUES ('" & Systems_ID.ToString & "','" & SW.Software_ID.ToString & "','" & Software_ID.ToString & "','" & Systems_Software_ID.ToString & "','" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "','" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "','" & SQL_Escape(SW.InstallDate) & "','" & SQL_Escape(SW.InstallLocation) & "','" & SQL_Escape(SW.InstallSource) & "','" & SQL_Escape(SW.LocalInstallSource) & "','" & SQL_Escape(SW.UninstallString) & "','" & SQL_Escape(SW.Profile) & "','" & "1')"
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = sSql
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                Console.WriteLine(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()
            SQL_Command.Transaction = SQL_Transaction

            ' Read back with the same three-part key the UPDATE half uses.
            SQL_Command.CommandText = "Select Systems_Software_Updates_ID FROM Systems_Software_Updates WHERE Systems_ID='" & Systems_ID.ToString & "' AND Software_ID='" & SW.Software_ID.ToString & "' AND Systems_Software_ID='" & Systems_Software_ID.ToString & "'"
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                Systems_Software_Updates_ID = CInt(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()

        Catch ex As Exception
            Systems_Software_Updates_ID = -1
            Console.WriteLine("DB_Do_Systems_Software_Updates: " & ex.Message)
        End Try
        Return Systems_Software_Updates_ID
    End Function


    ''' <summary>
    ''' Returns the AD_Description stored for SystemName, or "" when the system is unknown, the
    ''' value is NULL or the query fails.
    ''' </summary>
    Public Function DB_Get_AD_Description(ByVal SystemName As String) As String

        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim AD_Description As String = ""
        Dim SQL_DataReader As SqlDataReader

        Try
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = "SELECT AD_Description FROM [Systems] WHERE SystemName='" & SQL_Escape(SystemName) & "'"
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                If Not IsDBNull(SQL_DataReader(0)) Then AD_Description = CStr(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()
        Catch ex As Exception
            AD_Description = ""
        End Try

        Return AD_Description

    End Function

    ''' <summary>
    ''' Builds, but does not run, one statement per logical disk for DB_do. Rows are keyed by
    ''' system, DeviceID and today's date. A second scan on the same day overwrites that day's row,
    ''' while a scan on another day adds a new one, so sizes accumulate as a daily history. Unlike
    ''' the other hardware builders, there is no DELETE first.
    ''' </summary>
    Public Function DB_SQL_HW_LogicalDisks(ByVal System_ID As Integer, LogicalDisk() As LogicalDisks_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As LogicalDisks_Type
        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()
        For Each SQL_Rec In LogicalDisk
            ' Size and FreeSpace are written as their Integer values, IsSystemDrive as "True" or
            ' "False", and ScanDate as yyyy-MM-dd.
            SQL.Add("UPDATE [LogicalDisks] SET DeviceID='" & SQL_Escape(SQL_Rec.DeviceID) & "', IssystemDrive='" & SQL_Rec.IsSystemDrive.ToString & "', FileSystem='" & SQL_Escape(SQL_Rec.FileSystem) & "' ,Size ='" & SQL_Rec.Size.ToString & "' ,FreeSpace ='" & SQL_Rec.FreeSpace.ToString & "'  WHERE  Systems_ID = '" &
                    System_ID.ToString & "'  AND DeviceID='" & SQL_Escape(SQL_Rec.DeviceID) & "'  AND ScanDate='" & Today.ToString("yyyy-MM-dd") & "'  IF @@ROWCOUNT=0  INSERT INTO LogicalDisks (Systems_ID, DeviceID, IsSystemDrive, FileSystem, Size, FreeSpace, ScanDate) VALUES ('" &
                    System_ID.ToString & "','" & SQL_Escape(SQL_Rec.DeviceID) & "','" & SQL_Rec.IsSystemDrive.ToString & "', '" & SQL_Escape(SQL_Rec.FileSystem) & "','" & SQL_Rec.Size.ToString & "','" & SQL_Rec.FreeSpace.ToString & "','" & Today.ToString("yyyy-MM-dd") & "')")
        Next SQL_Rec
        Return SQL

    End Function

    ''' <summary>
    ''' Builds the statements that replace all physical disk rows of a system. There is one DELETE,
    ''' then for each disk an insert of its manufacturer name and an INSERT ... SELECT that takes
    ''' Manufacturers_ID from the row with that name. The order matters, because the SELECT can only
    ''' find the manufacturer after the insert before it.
    ''' </summary>
    Public Function DB_SQL_HW_PhysicalDisks(ByVal System_ID As Integer, PhysicalDisk() As PhysicalDiskDrives_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As PhysicalDiskDrives_Type
        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()
        ' Clears the previous scan's disks, so after DB_do runs the table holds exactly the
        ' current set.
        SQL.Add("DELETE FROM [HW_PhysicalDisks] WHERE Systems_ID = '" & System_ID.ToString & "'")
        'Find Manufacturer if it doesn't exist then create a new object and build the SQL string around it.
        For Each SQL_Rec In PhysicalDisk
            SQL.Add("INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
            ' The SELECT produces one row per Manufacturers row with that exact name, so the disk
            ' is inserted once for each matching manufacturer row. [Index] is bracketed because
            ' INDEX is a reserved word in T-SQL.
            SQL.Add("INSERT INTO HW_PhysicalDisks ( Systems_ID,Manufacturers_ID,Name,Description,Manufacturer,Model,SerialNumber,FirmwareRevision,DeviceID,ConfigManagerErrorCode,[Index],InterfaceType,MediaType,Partitions,PNPDeviceID,SCSIBus,SCSILogicalUnit,SCSIPort,SCSITargetId,Signature,Size,Status,TotalCylinders,TotalHeads,TotalSectors,TotalTracks,TracksPerCylinder,SectorsPerTrack) " &
                     "  SELECT '" & System_ID.ToString & "',Manufacturers.Manufacturers_ID,'" & SQL_Escape(SQL_Rec.Name) & "','" & SQL_Escape(SQL_Rec.Description) & "','" & SQL_Escape(SQL_Rec.Manufacturer) & "','" & SQL_Escape(SQL_Rec.Model) &
                     "','" & SQL_Escape(SQL_Rec.SerialNumber) & "','" & SQL_Escape(SQL_Rec.FirmwareRevision) & "','" & SQL_Escape(SQL_Rec.DeviceID) & "','" & SQL_Escape(SQL_Rec.ConfigManagerErrorCode) & "','" & SQL_Escape(SQL_Rec.Index) & "','" & SQL_Escape(SQL_Rec.InterfaceType) & "','" & SQL_Escape(SQL_Rec.MediaType) &
                      "','" & SQL_Escape(SQL_Rec.Partitions) & "','" & SQL_Escape(SQL_Rec.PNPDeviceID) &
                      "','" & SQL_Escape(SQL_Rec.SCSIBus) & "','" & SQL_Escape(SQL_Rec.SCSILogicalUnit) & "','" & SQL_Escape(SQL_Rec.SCSIPort) & "','" & SQL_Escape(SQL_Rec.SCSITargetId) & "','" & SQL_Escape(SQL_Rec.Signature) & "','" & SQL_Escape(SQL_Rec.Size) & "','" & SQL_Escape(SQL_Rec.Status) & "','" & SQL_Escape(SQL_Rec.TotalCylinders) & "','" & SQL_Escape(SQL_Rec.TotalHeads) & "','" & SQL_Escape(SQL_Rec.TotalSectors) & "','" & SQL_Escape(SQL_Rec.TotalTracks) & "','" & SQL_Escape(SQL_Rec.TracksPerCylinder) & "','" & SQL_Escape(SQL_Rec.SectorsPerTrack) & "'" & " FROM Manufacturers where (Manufacturer_Name ='" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
        Next SQL_Rec
        Return SQL

    End Function

    ''' <summary>
    ''' Same delete-then-insert pattern for memory modules. Each module's Manufacturers_ID comes
    ''' from the name inserted just before its own row.
    ''' </summary>
    Public Function DB_SQL_HW_MemoryDevice(ByVal System_ID As Integer, Mem() As MemDevice_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As MemDevice_Type
        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()
        SQL.Add("DELETE FROM [HW_MemDevices] WHERE Systems_ID = '" & System_ID.ToString & "'")
        'Find Manufacturer if it doesn't exist then create a new object and create an ID
        For Each SQL_Rec In Mem
            SQL.Add("INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
            SQL.Add("INSERT INTO HW_MemDevices ( Systems_ID, Manufacturers_ID, Description,PartNumber,BankLabel,Size,Speed,FormFactor, MemoryType,  DataWidth,  DeviceLocator) " &
                    "  SELECT '" & System_ID.ToString & "',Manufacturers.Manufacturers_ID,'" & SQL_Escape(SQL_Rec.Description) & "','" & SQL_Escape(SQL_Rec.PartNumber) & "','" & SQL_Escape(SQL_Rec.BankLabel) & "','" & SQL_Escape(SQL_Rec.Size) &
                     "','" & SQL_Escape(SQL_Rec.Speed) & "','" & SQL_Escape(SQL_Rec.FormFactor) & "','" & SQL_Escape(SQL_Rec.MemoryType) &
                     "','" & SQL_Escape(SQL_Rec.DataWidth) & "','" & SQL_Escape(SQL_Rec.DeviceLocator) &
                    "'" & " FROM Manufacturers where (Manufacturer_Name ='" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
        Next SQL_Rec
        Return SQL

    End Function

    ''' <summary>
    ''' Same delete-then-insert pattern for processors. All 26 descriptive fields are stored as
    ''' escaped text, with the manufacturer resolved by name.
    ''' </summary>
    Public Function DB_SQL_HW_Processors(ByVal System_ID As Integer, Processor() As Processor_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As Processor_Type
        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()
        SQL.Add("DELETE FROM [HW_Processors] WHERE Systems_ID = '" & System_ID.ToString & "'")

        'Find Manufacturer if it doesn't exist then create a new object and create an ID
        For Each SQL_Rec In Processor
            SQL.Add("INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
            SQL.Add("INSERT INTO HW_Processors ( Systems_ID, Manufacturers_ID, Name,Description,DeviceID,ProcessorID,Version,Revision,AddressWidth,Architecture,NumberOfCores,NumberOfLogicalProcessors,Availability,ErrorCode,Status,CurrentClockSpeed,MaximumClockSpeed,ExternalClockSpeed,DataWidth,Family,L2CacheSize,L2CacheSpeed,L3CacheSize,L3CacheSpeed,Level,ProcessorType,Role,SocketDesignation) " &
                     " SELECT '" & System_ID.ToString & "',Manufacturers.Manufacturers_ID,'" & SQL_Escape(SQL_Rec.Name) & "','" & SQL_Escape(SQL_Rec.Description) & "','" & SQL_Escape(SQL_Rec.DeviceID) & "','" & SQL_Escape(SQL_Rec.ProcessorID) &
                     "','" & SQL_Escape(SQL_Rec.Version) & "','" & SQL_Escape(SQL_Rec.Revision) & "','" & SQL_Escape(SQL_Rec.AddressWidth) & "','" & SQL_Escape(SQL_Rec.Architecture) & "','" & SQL_Escape(SQL_Rec.NumberOfCores) & "','" & SQL_Escape(SQL_Rec.NumberOfLogicalProcessors) & "','" & SQL_Escape(SQL_Rec.Availability) & "','" & SQL_Escape(SQL_Rec.ErrorCode) & "','" & SQL_Escape(SQL_Rec.Status) & "','" & SQL_Escape(SQL_Rec.CurrentClockSpeed) & "','" & SQL_Escape(SQL_Rec.MaximumClockSpeed) & "','" & SQL_Escape(SQL_Rec.ExternalClockSpeed) & "','" & SQL_Escape(SQL_Rec.DataWidth) & "','" & SQL_Escape(SQL_Rec.Family) & "','" & SQL_Escape(SQL_Rec.L2CacheSize) & "','" & SQL_Escape(SQL_Rec.L2CacheSpeed) & "','" & SQL_Escape(SQL_Rec.L3CacheSize) & "','" & SQL_Escape(SQL_Rec.L3CacheSpeed) & "','" & SQL_Escape(SQL_Rec.Level) & "','" & SQL_Escape(SQL_Rec.ProcessorType) & "','" & SQL_Escape(SQL_Rec.Role) & "','" & SQL_Escape(SQL_Rec.SocketDesignation) & "' FROM Manufacturers where (Manufacturer_Name ='" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
        Next SQL_Rec
        Return SQL

    End Function

    ''' <summary>
    ''' Builds two statements for one Windows feature. The first makes sure a Features row with this
    ''' FeatureName and DisplayName exists; the second inserts a Systems_Features row pointing at
    ''' it. The second is a plain INSERT with no DELETE or key check, so each call adds another row
    ''' for the system.
    ''' </summary>
    Public Function DB_SQL_Features(ByVal System_ID As Integer, ByVal FeatureName As String, ByVal DisplayName As String, ByVal InstallState As String, ByVal Status As String) As System.Collections.Specialized.StringCollection
        Dim SQL As New StringCollection
        SQL.Clear()
        'Update or insert basic data in features
        SQL.Add("UPDATE [Features] SET FeatureName='" & SQL_Escape(FeatureName) & "',DisplayName='" & SQL_Escape(DisplayName) & "' WHERE FeatureName='" & SQL_Escape(FeatureName) & "' AND DisplayName='" & SQL_Escape(DisplayName) & "' " &
                    " IF @@ROWCOUNT=0 INSERT INTO Features (FeatureName, DisplayName) VALUES ('" & SQL_Escape(FeatureName) & "','" & SQL_Escape(DisplayName) & "')")

        'Update or insert Data in Systems_Features
        SQL.Add("INSERT INTO Systems_Features ( Systems_ID, Features_ID, InstallState, Status) " &
                " SELECT '" & System_ID.ToString & "',Features.Features_ID,'" & SQL_Escape(InstallState) & "','" & SQL_Escape(Status) &
                "' FROM Features where (FeatureName ='" & SQL_Escape(FeatureName) & "' AND DisplayName ='" & SQL_Escape(DisplayName) & "')")

        Return SQL

    End Function

    ''' <summary>
    ''' Delete-then-insert for enclosures. The manufacturer name is inserted before each row so the
    ''' INSERT ... SELECT can join on it.
    ''' </summary>
    Public Function DB_SQL_HW_Enclosures(ByVal System_ID As Integer, Enclosure() As Enclosure_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As Enclosure_Type
        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()
        SQL.Add("DELETE FROM [HW_Enclosures] WHERE Systems_ID = '" & System_ID.ToString & "'")
        'Find Manufacturer if it doesn't exist then create a new object and create an ID
        For Each SQL_Rec In Enclosure

            SQL.Add("INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
            SQL.Add("INSERT INTO HW_Enclosures ( Systems_ID, Manufacturers_ID, Description, ChassisType, LockPresent, SerialNumber, ServicePhilosophy) " &
                     " SELECT '" & System_ID.ToString & "',Manufacturers.Manufacturers_ID,'" & SQL_Escape(SQL_Rec.Description) & "','" & SQL_Escape(SQL_Rec.ChassisType) & "','" & SQL_Escape(SQL_Rec.LockPresent) & "','" & SQL_Escape(SQL_Rec.SerialNumber) &
                      "','" & SQL_Escape(SQL_Rec.ServicePhilosophy) & "'" & " FROM Manufacturers where (Manufacturer_Name ='" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
        Next SQL_Rec
        Return SQL

    End Function

    ''' <summary>
    ''' Delete-then-insert for batteries. Voltage and Chemistry are stored as text exactly as
    ''' scanned.
    ''' </summary>
    Public Function DB_SQL_HW_Battery(ByVal System_ID As Integer, Battery() As Batteries_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As Batteries_Type
        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()
        SQL.Add("DELETE FROM [HW_Batteries] WHERE Systems_ID = '" & System_ID.ToString & "'")
        'Find Manufacturer if it doesn't exist then create a new object and create an ID
        For Each SQL_Rec In Battery
            SQL.Add("INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
            SQL.Add("INSERT INTO HW_Batteries ( Systems_ID, Manufacturers_ID, Description, DeviceID, Chemistry, Voltage) " &
                     " SELECT '" & System_ID.ToString & "',Manufacturers.Manufacturers_ID,'" & SQL_Escape(SQL_Rec.Description) &
                     "','" & SQL_Escape(SQL_Rec.DeviceID) &
                     "','" & SQL_Escape(SQL_Rec.Chemistry) & "','" & SQL_Escape(SQL_Rec.Voltage) & "'" & " FROM Manufacturers where (Manufacturer_Name ='" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
        Next SQL_Rec
        Return SQL

    End Function

    ''' <summary>
    ''' Delete-then-insert for BIOS entries, each tied to its manufacturer by name.
    ''' </summary>
    Public Function DB_SQL_HW_BIOS(ByVal System_ID As Integer, BIOS() As BIOS_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As BIOS_Type
        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()
        SQL.Add("DELETE FROM [HW_BIOS] WHERE Systems_ID = '" & System_ID.ToString & "'")
        'Find Manufacturer if it doesn't exist then create a new object and create an ID
        For Each SQL_Rec In BIOS
            SQL.Add("INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
            SQL.Add("INSERT INTO HW_BIOS ( Systems_ID, Manufacturers_ID, Description, Serial, Version) " &
                     " SELECT '" & System_ID.ToString & "',Manufacturers.Manufacturers_ID,'" & SQL_Escape(SQL_Rec.Description) &
                     "','" & SQL_Escape(SQL_Rec.Serial) &
                     "','" & SQL_Escape(SQL_Rec.Version) & "'" & " FROM Manufacturers where (Manufacturer_Name ='" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
        Next SQL_Rec
        Return SQL

    End Function

    ''' <summary>
    ''' Delete-then-insert for keyboards, each tied to its manufacturer by name.
    ''' </summary>
    Public Function DB_SQL_HW_KeyBoards(ByVal System_ID As Integer, KeyBoards() As KeyBoards_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As KeyBoards_Type
        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()
        SQL.Add("DELETE FROM [HW_KeyBoards] WHERE Systems_ID = '" & System_ID.ToString & "'")
        'Find Manufacturer if it doesn't exist then create a new object and create an ID
        For Each SQL_Rec In KeyBoards
            SQL.Add("INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
            SQL.Add("INSERT INTO HW_KeyBoards ( Systems_ID, Manufacturers_ID, Description, Layout, NumberOfFunctionKeys) " &
                     " SELECT '" & System_ID.ToString & "',Manufacturers.Manufacturers_ID,'" & SQL_Escape(SQL_Rec.Description) &
                     "','" & SQL_Escape(SQL_Rec.Layout) &
                     "','" & SQL_Escape(SQL_Rec.NumberOfFunctionKeys) & "'" & " FROM Manufacturers where (Manufacturer_Name ='" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
        Next SQL_Rec
        Return SQL

    End Function

    ''' <summary>
    ''' Delete-then-insert for network adapters. This is the only builder that rewrites flag fields
    ''' before building the SQL, so the stored flags are always "0" or "1", except IP_Enabled.
    ''' </summary>
    Public Function DB_SQL_HW_NetworkAdapters(ByVal System_ID As Integer, NetworkAdapters() As NetworkAdapters_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As NetworkAdapters_Type
        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()
        SQL.Add("DELETE FROM [HW_NetworkAdapters] WHERE Systems_ID = '" & System_ID.ToString & "'") '0279
        'Find Manufacturer if it doesn't exist then create a new object and create an ID
        For Each SQL_Rec In NetworkAdapters
            SQL.Add("INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SQL_Rec.Manufacturer) & "')")

            ' SQL_Rec is a copy of the array element, so this normalisation is not seen by the
            ' caller. An unset flag holds the null character and is stored as "0".
            If SQL_Rec.DHCP_Enabled <> "1" Then SQL_Rec.DHCP_Enabled = "0"
            If SQL_Rec.DNS_Enabled_For_WINS <> "1" Then SQL_Rec.DNS_Enabled_For_WINS = "0"
            If SQL_Rec.DNS_Enabled_Domain_Registration <> "1" Then SQL_Rec.DNS_Enabled_Domain_Registration = "0"
            If SQL_Rec.DNS_Enabled_Full_Registration <> "1" Then SQL_Rec.DNS_Enabled_Full_Registration = "0"
            If SQL_Rec.WINS_Enable_LMHosts <> "1" Then SQL_Rec.WINS_Enable_LMHosts = "0"
            If SQL_Rec.IP_Filter_Security_Enabled <> "1" Then SQL_Rec.IP_Filter_Security_Enabled = "0" '0233-1
            ' The Char flags are concatenated directly, since after normalisation they can only be
            ' "0" or "1".
            SQL.Add("INSERT INTO HW_NetworkAdapters ( Systems_ID, Manufacturers_ID, Description, IP_Enabled                      , MAC                             , IPv4_Address                    , IPv6_Address                    , IPv4_Subnet                     , IPv6_Subnet                     , IP_Default_Gateway              , IP_Gateway_Cost_Metric          , DHCP_Enabled                    , DHCP_Server                     , DHCP_LeaseObtained              , DHCP_LeaseExpired               , Netbios_Options                 , DNS_Domain                      , DNS_Hostname                    , DNS_Primary                     , DNS_Secondary                   , DNS_Tertiary                    , DNS_DomainSuffixSearchOrder     , DNS_Enabled_For_WINS            , DNS_Enabled_Domain_Registration , DNS_Enabled_Full_Registration   , WINS_Enable_LMHosts             , WINS_Primary                    , WINS_Secondary                  , Database_Path                   , IP_Filter_Security_Enabled      , Tcp_Window_Size)  SELECT '" & System_ID.ToString & "',Manufacturers.Manufacturers_ID,'" & SQL_Escape(SQL_Rec.Description) & "','" & SQL_Rec.IP_Enabled &
                    "','" & SQL_Escape(SQL_Rec.MAC) & "','" & SQL_Escape(SQL_Rec.IPv4_Address) & "','" & SQL_Escape(SQL_Rec.IPv6_Address) &
                    "','" & SQL_Escape(SQL_Rec.IPv4_Subnet) & "','" & SQL_Escape(SQL_Rec.IPv6_Subnet) & "','" & SQL_Escape(SQL_Rec.IP_Default_Gateway) &
                    "','" & SQL_Escape(SQL_Rec.IP_Gateway_Cost_Metric) & "','" & SQL_Rec.DHCP_Enabled & "','" & SQL_Escape(SQL_Rec.DHCP_Server) &
                    "','" & SQL_Escape(SQL_Rec.DHCP_LeaseObtained) & "','" & SQL_Escape(SQL_Rec.DHCP_LeaseExpired) & "','" & SQL_Escape(SQL_Rec.Netbios_Options) &
                    "','" & SQL_Escape(SQL_Rec.DNS_Domain) & "','" & SQL_Escape(SQL_Rec.DNS_Hostname) & "','" & SQL_Escape(SQL_Rec.DNS_Primary) &
                    "','" & SQL_Escape(SQL_Rec.DNS_Secondary) & "','" & SQL_Escape(SQL_Rec.DNS_Tertiary) & "','" & SQL_Escape(SQL_Rec.DNS_DomainSuffixSearchOrder) &
                    "','" & SQL_Rec.DNS_Enabled_For_WINS & "','" & SQL_Rec.DNS_Enabled_Domain_Registration & "','" & SQL_Rec.DNS_Enabled_Full_Registration &
                    "','" & SQL_Rec.WINS_Enable_LMHosts & "','" & SQL_Escape(SQL_Rec.WINS_Primary) & "','" & SQL_Escape(SQL_Rec.WINS_Secondary) &
                    "','" & SQL_Escape(SQL_Rec.Database_Path) & "','" & SQL_Rec.IP_Filter_Security_Enabled &
                    "','" & SQL_Escape(SQL_Rec.Tcp_Window_Size) & "'" & " FROM Manufacturers where (Manufacturer_Name ='" & SQL_Escape(SQL_Rec.Manufacturer) & "')") '0233
        Next SQL_Rec
        Return SQL

    End Function

    ''' <summary>
    ''' Delete-then-insert for onboard devices. The system id comes from the argument, not from the
    ''' record.
    ''' </summary>
    Public Function DB_SQL_HW_OnboardDevices(ByVal System_ID As Integer, OnboardDevices() As OnboardDevices_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As OnboardDevices_Type
        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()
        SQL.Add("DELETE FROM [HW_OnBoardDevices] WHERE Systems_ID = '" & System_ID.ToString & "'")
        'Find Manufacturer if it doesn't exist then create a new object and create an ID
        For Each SQL_Rec In OnboardDevices
            SQL.Add("INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
            SQL.Add("INSERT INTO HW_OnBoardDevices ( Systems_ID, Manufacturers_ID, Description, PartNumber, DeviceType, SKUNumber) " &
                     " SELECT '" & System_ID.ToString & "',Manufacturers.Manufacturers_ID,'" & SQL_Escape(SQL_Rec.Description) &
                     "','" & SQL_Escape(SQL_Rec.PartNumber) &
                     "','" & SQL_Escape(SQL_Rec.DeviceType) &
                     "','" & SQL_Escape(SQL_Rec.SKUNumber) & "'" &
                    " FROM Manufacturers where (Manufacturer_Name ='" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
        Next SQL_Rec
        Return SQL

    End Function

    ''' <summary>
    ''' Delete-then-insert for parallel ports, each tied to its manufacturer by name.
    ''' </summary>
    Public Function DB_SQL_HW_ParallelPorts(ByVal System_ID As Integer, ParallelPorts() As ParallelPorts_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As ParallelPorts_Type
        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()
        SQL.Add("DELETE FROM [HW_ParallelPorts] WHERE Systems_ID = '" & System_ID.ToString & "'")
        'Find Manufacturer if it doesn't exist then create a new object and create an ID
        For Each SQL_Rec In ParallelPorts
            SQL.Add("INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
            SQL.Add("INSERT INTO HW_ParallelPorts ( Systems_ID, Manufacturers_ID, Description, DeviceID) " &
                     " SELECT '" & System_ID.ToString & "',Manufacturers.Manufacturers_ID,'" & SQL_Escape(SQL_Rec.Description) &
                     "','" & SQL_Escape(SQL_Rec.DeviceID) &
                     "' FROM Manufacturers where (Manufacturer_Name ='" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
        Next SQL_Rec
        Return SQL

    End Function

    ''' <summary>
    ''' Delete-then-insert for serial ports. ProviderType is stored as text.
    ''' </summary>
    Public Function DB_SQL_HW_SerialPorts(ByVal System_ID As Integer, SerialPorts() As SerialPorts_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As SerialPorts_Type
        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()
        SQL.Add("DELETE FROM [HW_SerialPorts] WHERE Systems_ID = '" & System_ID.ToString & "'")
        'Find Manufacturer if it doesn't exist then create a new object and create an ID
        For Each SQL_Rec In SerialPorts
            SQL.Add("INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
            SQL.Add("INSERT INTO HW_SerialPorts ( Systems_ID, Manufacturers_ID, Description, DeviceID, ProviderType) " &
                     " SELECT '" & System_ID.ToString & "',Manufacturers.Manufacturers_ID,'" & SQL_Escape(SQL_Rec.Description) &
                     "','" & SQL_Escape(SQL_Rec.DeviceID) &
                     "','" & SQL_Escape(SQL_Rec.ProviderType) &
                     "' FROM Manufacturers where (Manufacturer_Name ='" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
        Next SQL_Rec
        Return SQL

    End Function

    ''' <summary>
    ''' Delete-then-insert for sound cards, each tied to its manufacturer by name.
    ''' </summary>
    Public Function DB_SQL_HW_SoundCards(ByVal System_ID As Integer, SoundCards() As SoundCards_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As SoundCards_Type
        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()
        SQL.Add("DELETE FROM [HW_SoundCards] WHERE Systems_ID = '" & System_ID.ToString & "'")
        'Find Manufacturer if it doesn't exist then create a new object and create an ID
        For Each SQL_Rec In SoundCards
            SQL.Add("INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
            SQL.Add("INSERT INTO HW_SoundCards ( Systems_ID, Manufacturers_ID, Description, ProductName) " &
                     " SELECT '" & System_ID.ToString & "',Manufacturers.Manufacturers_ID,'" & SQL_Escape(SQL_Rec.Description) &
                     "','" & SQL_Escape(SQL_Rec.ProductName) &
                      "' FROM Manufacturers where (Manufacturer_Name ='" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
        Next SQL_Rec
        Return SQL

    End Function


    ''' <summary>
    ''' Delete-then-insert for video adapters. DriverDate is checked per adapter before its row is
    ''' built.
    ''' </summary>
    Public Function DB_SQL_HW_VideoAdapters(ByVal System_ID As Integer, VideoAdapters() As VideoAdapters_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As VideoAdapters_Type
        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()

        SQL.Add("DELETE FROM [HW_VideoAdapters] WHERE Systems_ID = '" & System_ID.ToString & "'")

        'date conversion

        Dim myDate As Date
        Dim mydateFormat As String


        'Find Manufacturer if it doesn't exist then create a new object and create an ID
        For Each SQL_Rec In VideoAdapters
            SQL.Add("INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SQL_Rec.Manufacturer) & "')")

            mydateFormat = "yyyyMMdd"
            ' An eight-digit year-month-day string is kept as is, and anything else becomes empty.
            ' The change applies only to the loop's copy of the element.
            If Date.TryParseExact(SQL_Rec.DriverDate, mydateFormat, New System.Globalization.CultureInfo("en-US"),
                System.Globalization.DateTimeStyles.None,
                myDate) = False Then
                SQL_Rec.DriverDate = ""
            End If

            SQL.Add("INSERT INTO HW_VideoAdapters ( Systems_ID, Manufacturers_ID, Description, AdapterCompatibility, AdapterRAM, AdapterDAC_Type, DriverVersion, DriverDate, DriverFiles, VideoMode, VideoProcessor) " &
                     " SELECT '" & System_ID.ToString & "',Manufacturers.Manufacturers_ID,'" & SQL_Escape(SQL_Rec.Description) &
                     "','" & SQL_Escape(SQL_Rec.AdapterCompatibility) &
                     "','" & SQL_Escape(SQL_Rec.AdapterRAM) &
                     "','" & SQL_Escape(SQL_Rec.AdapterDAC_Type) &
                     "','" & SQL_Escape(SQL_Rec.DriverVersion) &
                     "','" & SQL_Escape(SQL_Rec.DriverDate) &
                     "','" & SQL_Escape(SQL_Rec.DriverFiles) &
                     "','" & SQL_Escape(SQL_Rec.VideoMode) &
                     "','" & SQL_Escape(SQL_Rec.VideoProcessor) & "'" &
                     " FROM Manufacturers where (Manufacturer_Name ='" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
        Next SQL_Rec
        Return SQL

    End Function

    ''' <summary>
    ''' Delete-then-insert for base boards, each tied to its manufacturer by name.
    ''' </summary>
    Public Function DB_SQL_HW_BaseBoards(ByVal Systems_ID As Integer,
        BaseBoards() As BaseBoards_Type) As System.Collections.Specialized.StringCollection

        Dim SQL_Rec As BaseBoards_Type

        Dim SQL As System.Collections.Specialized.StringCollection

        SQL = New StringCollection
        SQL.Clear()
        SQL.Add("DELETE FROM [HW_BaseBoards] WHERE Systems_ID = '" & Systems_ID.ToString & "'")

        For Each SQL_Rec In BaseBoards
            SQL.Add("INSERT INTO Manufacturers(Manufacturer_NAME) VALUES ('" & SQL_Escape(SQL_Rec.Manufacturer) & "')")
            SQL.Add("INSERT INTO HW_BaseBoards (Systems_ID, Manufacturers_ID, Description, Product, Version, SerialNumber) " &
                    " SELECT '" &
                    Systems_ID.ToString & "',Manufacturers.Manufacturers_ID,'" & SQL_Escape(SQL_Rec.Description) & "','" & SQL_Escape(SQL_Rec.Product) &
                    "','" & SQL_Escape(SQL_Rec.Version) & "','" & SQL_Escape(SQL_Rec.SerialNumber) & "'" &
                    " FROM Manufacturers where (Manufacturer_Name ='" & SQL_Escape(SQL_Rec.Manufacturer) & "')")

        Next SQL_Rec

        Return SQL

    End Function


    ''' <summary>
    ''' Upserts the Systems_Users link for a user already resolved by DB_Do_User, so User.Users_ID
    ''' must hold that id. Returns False if the statement throws.
    ''' </summary>
    Public Function DB_DO_System_User(ByVal System_ID As Integer, ByVal User As User_Rec_Type) As Boolean

        Dim Result As Boolean = True


        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim SQL As String

        Try
            SQL = "UPDATE Systems_Users SET Affinity_Time='" & SQL_Escape(User.LastUseTime) & "',Last_ScanTime='" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") &
                "' WHERE Systems_Id = '" & System_ID.ToString & "' AND Users_ID = '" & User.Users_ID.ToString & "' " &
                "IF @@ROWCOUNT=0 " &
                "INSERT INTO Systems_Users (Systems_ID,Users_ID,Affinity_Code,Affinity_Time,First_ScanTime,Last_ScanTime) " &
                "VALUES ('" & System_ID.ToString & "','" & User.Users_ID.ToString & "','" & SQL_Escape(User.Affinity_Code) & "','" & SQL_Escape(User.LastUseTime) & "','" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "','" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "')"
            Dim SQL_DataReader As SqlDataReader
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = SQL
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
            End While
            SQL_DataReader.Close()
        Catch ex As Exception
            Console.WriteLine("DB_DO_Systems_Users    : " & ex.Message)
            Console.WriteLine("DB_DO_Systems_Users SQL: " & SQL)
            Result = False
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns the Users_ID for UserName and DomainName. A new user is inserted with first and last
    ''' scan time; an existing one only has Last_ScanTime refreshed. Returns -1 when either name is
    ''' blank after trimming or the database call fails.
    ''' </summary>
    Public Function DB_Do_User(ByVal User_Rec As User_Rec_Type) As Integer

        Dim Result As Integer = -1
        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand

        ' Blank names are rejected before any query, so no user row with an empty name or domain
        ' is created.
        If User_Rec.UserName.Trim = "" Or User_Rec.DomainName.Trim = "" Then
            Result = -1
        Else

            Dim SQL As String
            Try

                SQL = "UPDATE [Users] SET " &
                "Last_ScanTime='" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "' " &
                "WHERE (UserName= '" & SQL_Escape(User_Rec.UserName) & "' AND DomainName= '" & SQL_Escape(User_Rec.DomainName) & "')" &
                " IF @@ROWCOUNT=0 " &
                "Begin " &
               "INSERT INTO Users (UserName, DomainName,First_ScanTime,Last_ScanTime) " &
               "VALUES ('" & SQL_Escape(User_Rec.UserName) & "','" & SQL_Escape(User_Rec.DomainName) & "','" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") &
                           "','" & Date.Now.ToString("yyyy-MM-dd HH':'mm':'ss") & "') " &
                "End"


                Dim SQL_DataReader As SqlDataReader
                SQL_Command.Transaction = SQL_Transaction
                SQL_Command.CommandText = SQL
                SQL_DataReader = SQL_Command.ExecuteReader()
                While SQL_DataReader.Read
                End While
                SQL_DataReader.Close()

                'Read the id;
                SQL_Command.Transaction = SQL_Transaction
                SQL_Command.CommandText = "Select Users_ID FROM Users WHERE UserName = '" & SQL_Escape(User_Rec.UserName) & "' AND DomainName='" & SQL_Escape(User_Rec.DomainName) & "'"
                SQL_DataReader = SQL_Command.ExecuteReader()
                While SQL_DataReader.Read
                    Result = CInt(SQL_DataReader(0))
                End While
                SQL_DataReader.Close()

            Catch ex As Exception
                Result = -1
            End Try
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Upserts a Tasks row by Name and returns its id as text: "-1" on error, or "0" if the row
    ''' cannot be read back.
    ''' </summary>
    Public Function DB_DO_Tasks(ByVal TaskName As String, ByVal Description As String) As String

        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim SQL As String
        Dim Tasks_ID As String = "0"

        'Replace all single quotes
        If IsNothing(TaskName) = False Then TaskName = TaskName.Replace("'", "´")
        If IsNothing(Description) = False Then Description = Description.Replace("'", "´")

        Try
            SQL = "UPDATE [Tasks] SET Description='" & Description & "' WHERE Name='" & TaskName & "' " &
            "IF @@ROWCOUNT=0 " &
            "INSERT INTO Tasks (Name, Description) " &
            "VALUES ('" & TaskName & "','" & Description & "')"

            Dim SQL_DataReader As SqlDataReader
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = SQL
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
            End While
            SQL_DataReader.Close()
            'Read the id;
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = "SELECT Tasks_ID FROM [Tasks] WHERE Name='" & TaskName & "'"
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                Tasks_ID = CStr(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()

            Return Tasks_ID

        Catch ex As Exception
            Tasks_ID = "-1"
            Return Tasks_ID
        End Try


    End Function


    ''' <summary>
    ''' Upserts the result of one task item, keyed by system, task id and ItemName, so running the
    ''' same item again overwrites its previous result. Returns True on success, or False if the
    ''' statement throws.
    ''' </summary>
    Public Function DB_Systems_TaskActions(ByVal Systems_ID As Integer, ByVal Task_ID As Integer, ByVal TaskAction As TasksAction_Structure_Type) As Boolean

        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim SQL As String
        If IsNothing(TaskAction.TaskName) = False Then TaskAction.TaskName = TaskAction.TaskName.Replace("'", "´")
        If IsNothing(TaskAction.TaskDescription) = False Then TaskAction.TaskDescription = TaskAction.TaskDescription.Replace("'", "´")
        ' Dots become colons, so "10.15.30" is stored as "10:15:30".
        TaskAction.StartTime = TaskAction.StartTime.Replace(".", ":")
        TaskAction.EndTime = TaskAction.EndTime.Replace(".", ":")

        Try

            SQL = "UPDATE Systems_TaskActions SET ItemDescription = '" & SQL_Escape(TaskAction.ItemDescription) & "',Action ='" & SQL_Escape(TaskAction.Action) & "',ExitCode ='" & SQL_Escape(TaskAction.ExitCode) &
                    "',ExitString ='" & SQL_Escape(TaskAction.ExitString) & "',StartTime ='" & SQL_Escape(TaskAction.StartTime) &
                    "',EndTime ='" & SQL_Escape(TaskAction.EndTime) & "' " &
                    "WHERE Systems_Id = '" & Systems_ID.ToString & "' AND Tasks_ID = '" & Task_ID.ToString & "' AND ItemName = '" & SQL_Escape(TaskAction.ItemName) & "' " &
                    "IF @@ROWCOUNT=0 " &
                    "INSERT INTO Systems_TaskActions (Systems_ID,Tasks_ID,ItemName,ItemDescription,Action,ExitCode,ExitString,StartTime,EndTime) " &
                    "VALUES ('" & Systems_ID.ToString & "','" & Task_ID.ToString & "','" & SQL_Escape(TaskAction.ItemName) & "','" & SQL_Escape(TaskAction.ItemDescription) &
                    "','" & SQL_Escape(TaskAction.Action) & "','" & SQL_Escape(TaskAction.ExitCode) &
                    "','" & SQL_Escape(TaskAction.ExitString) & "','" & SQL_Escape(TaskAction.StartTime) &
                    "','" & SQL_Escape(TaskAction.EndTime) & "')"

            Dim SQL_DataReader As SqlDataReader
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = SQL
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
            End While
            SQL_DataReader.Close()


            Return True

        Catch ex As Exception
            Return False

        End Try


    End Function

    ''' <summary>
    ''' Upserts a Windows Update entry and writes its WU_ID back into the ByRef WU. Returns False if
    ''' anything throws.
    ''' </summary>
    Public Function DB_DO_WU(ByRef WU As WU_Structure_Type) As Boolean

        Dim Result As Boolean = True
        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim SQL As String
        ' Description gets the same quote-to-accent swap as task names and is then written without
        ' SQL_Escape.
        If IsNothing(WU.Description) = False Then WU.Description = WU.Description.Replace("'", "´") '0280


        '0301
        If IsNothing(WU.KBArticleIDs) = True Then WU.KBArticleIDs = ""

        Try
            ' The UPDATE half matches on Title and Revision, while the id below is read back by
            ' Update_ID and Revision.
            SQL = "UPDATE WU SET Update_ID='" & SQL_Escape(WU.Update_ID) & "', " &
            "Category='" & SQL_Escape(WU.Category) & "', " &
            "LastDeploymentChangeTime='" & WU.LastDeploymentChangeTime.ToString("yyyy-MM-dd") & "',Description='" & WU.Description & "', " &
            "KBArticles='" & SQL_Escape(WU.KBArticleIDs) & "', " &
            "SupportUrl='" & SQL_Escape(WU.SupportUrl) & "', " &
            "MoreInfoUrl='" & SQL_Escape(WU.MoreInfoUrls) & "' " &
            " WHERE (Title='" & SQL_Escape(WU.Title) & "' AND Revision='" & SQL_Escape(WU.Revision) & "')" &
            " IF @@ROWCOUNT=0 " &
            " INSERT INTO WU (Update_ID,Revision,Title,Category,LastDeploymentChangeTime,Description,KBArticles,SupportUrl,MoreInfoUrl) " &
            " VALUES ('" & SQL_Escape(WU.Update_ID) & "','" & SQL_Escape(WU.Revision) & "','" & SQL_Escape(WU.Title) &
            "','" & SQL_Escape(WU.Category) & "','" & WU.LastDeploymentChangeTime.ToString("yyyy-MM-dd") & "','" & WU.Description &
            "','" & SQL_Escape(WU.KBArticleIDs) &
            "','" & SQL_Escape(WU.SupportUrl) &
            "','" & SQL_Escape(WU.MoreInfoUrls) &
            "' )"

            Dim SQL_DataReader As SqlDataReader
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = SQL
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                Console.WriteLine(SQL_DataReader(0))

            End While
            SQL_DataReader.Close()


            '0282 After the UpdateInsert get the last id of the record
            SQL_Command.Transaction = SQL_Transaction
            ' If no row matches, WU_ID keeps the value the caller passed in.
            SQL_Command.CommandText = "Select WU_ID FROM WU  WHERE Update_ID='" & SQL_Escape(WU.Update_ID) & "' AND Revision='" & SQL_Escape(WU.Revision) & "'"
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                WU.WU_ID = CStr(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()

        Catch ex As Exception
            Console.WriteLine("DB_DO_WU: " & ex.Message)
            Console.WriteLine("DB_DO_WU: " & SQL)
            Result = False
        End Try
        Return Result

    End Function

    ''' <summary>
    ''' Removes every Systems_WU row of a system, so DB_DO_Systems_WU rebuilds the links for the
    ''' current scan only.
    ''' </summary>
    Public Function DB_DO_Delete_Systems_WU(ByVal Systems_ID As Integer) As Boolean

        Dim Result As Boolean = True
        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim SQL As String
        Try
            SQL = "DELETE FROM Systems_WU WHERE Systems_ID ='" & Systems_ID.ToString & "'"

            Dim SQL_DataReader As SqlDataReader
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = SQL
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                Console.WriteLine(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()


        Catch ex As Exception
            Console.WriteLine("DB_DO_Delete_Systems_WU: " & ex.Message)
            Console.WriteLine("DB_DO_WU: " & SQL)
            Result = False
        End Try
        Return Result

    End Function

    ''' <summary>
    ''' Removes the system's WU_History rows. DB_DO_WU_History only inserts, so without this step
    ''' each scan would add the same history again.
    ''' </summary>
    Public Function DB_DO_Delete_WU_History(ByVal Systems_ID As Integer) As Boolean

        Dim Result As Boolean = True
        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim SQL As String
        Try

            SQL = "DELETE FROM WU_History WHERE Systems_ID ='" & Systems_ID.ToString & "'"

            Dim SQL_DataReader As SqlDataReader
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = SQL
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
                Console.WriteLine(SQL_DataReader(0))
            End While
            SQL_DataReader.Close()


        Catch ex As Exception
            Console.WriteLine("DB_DO_Delete_WU_History: " & ex.Message)
            Console.WriteLine("DB_DO_WU: " & SQL)
            Result = False
        End Try
        Return Result

    End Function
    ''' <summary>
    ''' Inserts one history event for a system and update, storing both the numeric codes and their
    ''' text forms. The texts are also handed back through the ByRef History. Returns False if the
    ''' insert throws.
    ''' </summary>
    Public Function DB_DO_WU_History(ByVal Systems_ID As Integer, ByVal WU_ID As Integer, ByRef History As WU_History_Structure_Type) As Boolean


        Dim Result As Boolean = True
        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim SQL As String

        Select Case History.Operation '0280
            Case 1
                History.Operation_Text = "Install"
            Case 2
                History.Operation_Text = "UnInstall"
            Case Else
                History.Operation_Text = "Other"
        End Select

        Select Case History.InstallServerType '0282
            Case 0
                History.InstallServerType_Text = "Default"
            Case 1
                History.InstallServerType_Text = "Managed Server"
            Case 2
                History.InstallServerType_Text = "MS Update Server"
            Case 3
                History.InstallServerType_Text = "Others"
            Case Else
                History.InstallServerType_Text = "Others"
        End Select

        Try


            ' ActionTime keeps both date and time, using the culture-independent format.
            SQL = "INSERT INTO WU_History (Systems_ID,WU_ID,ActionTime,Operation,OperationText,HResult,SourceServerType,ServerTypeText) " &
           " VALUES ('" & Systems_ID.ToString & "','" & WU_ID.ToString &
                "','" & History.ActionTime.ToString("yyyy-MM-dd HH':'mm':'ss") & "','" & History.Operation.ToString &
                "','" & History.Operation_Text &
                "','" & SQL_Escape(History.HResult.ToString) &
                "','" & History.InstallServerType.ToString &
                "','" & History.InstallServerType_Text &
                "')"
            Dim SQL_DataReader As SqlDataReader
            SQL_Command.Transaction = SQL_Transaction
            SQL_Command.CommandText = SQL
            SQL_DataReader = SQL_Command.ExecuteReader()
            While SQL_DataReader.Read
            End While
            SQL_DataReader.Close()

        Catch ex As Exception
            Console.WriteLine("DB_DO_WU_History: " & ex.Message)
            Console.WriteLine("DB_DO_WU_History: " & History.ActionTime.ToString) '0230
            Console.WriteLine("DB_DO_WU: " & SQL)
            Result = False
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Upserts the link between a system and an update. IsInstalled, written as "True" or "False",
    ''' is refreshed on every call along with the source flag, while Deadline is written only on the
    ''' first insert. Returns False if the statement throws, and True when no statement applies.
    ''' </summary>
    Public Function DB_DO_Systems_WU(ByVal Systems_ID As Integer, ByVal WU_ID As Integer, ByRef WU As WU_Structure_Type) As Boolean

        Dim Result As Boolean = True
        Dim SQL_Command As SqlCommand = SQL_Connection.CreateCommand
        Dim SQL As String
        Try
            'date conversion

            Dim myDate As Date
            Dim mydateFormat As String

            mydateFormat = "yyyyMMdd"

            ' Deadline must be eight-digit yyyyMMdd; any other text is stored as empty.
            If Date.TryParseExact(WU.Deadline, mydateFormat,
                                  New System.Globalization.CultureInfo("en-US"),
                                  System.Globalization.DateTimeStyles.None,
                                  myDate) = False Then WU.Deadline = ""

            If WU.IsManagedServer = True Then
                SQL = "UPDATE Systems_WU SET Isinstalled='" & WU.IsInstalled.ToString & "' , IsManagedServer='1' WHERE Systems_Id = '" &
              Systems_ID.ToString & "' AND WU_ID = '" & WU_ID.ToString &
                "' " & "IF @@ROWCOUNT=0 INSERT INTO Systems_WU (Systems_ID,WU_ID,Deadline,IsInstalled,IsManagedServer,IsWindowsUpdate) VALUES ('" &
                Systems_ID.ToString &
                "','" & WU_ID.ToString & "','" & SQL_Escape(WU.Deadline) & "','" & WU.IsInstalled.ToString &
                "', '1', '0')"
            End If
            ' Runs after the managed-server check, so when both flags are True this statement is
            ' the one executed.
            If WU.IsWindowsUpdate = True Then
                SQL = "UPDATE Systems_WU SET Isinstalled='" & WU.IsInstalled.ToString & "' , IsWindowsUpdate='1'WHERE Systems_Id = '" &
                    Systems_ID.ToString & "' AND WU_ID = '" & WU_ID.ToString &
                "' " & "IF @@ROWCOUNT=0 INSERT INTO Systems_WU (Systems_ID,WU_ID,Deadline,IsInstalled,IsManagedServer,IsWindowsUpdate) VALUES ('" &
                Systems_ID.ToString &
                "','" & WU_ID.ToString & "','" & SQL_Escape(WU.Deadline) & "','" & WU.IsInstalled.ToString &
                "', '0', '1')"
            End If

            ' SQL is still Nothing when neither flag is True, and nothing is written.
            If IsNothing(SQL) = False Then
                Dim SQL_DataReader As SqlDataReader
                SQL_Command.Transaction = SQL_Transaction
                SQL_Command.CommandText = SQL
                SQL_DataReader = SQL_Command.ExecuteReader()
                While SQL_DataReader.Read
                End While
                SQL_DataReader.Close()
            End If

        Catch ex As Exception
            Console.WriteLine("DB_DO_Systems_WU: " & ex.Message)
            Console.WriteLine("DB_DO_Systems_WU Title: " & WU.Title) '0256
            Console.WriteLine("DB_DO_WU SQL: " & SQL)
            Result = False
        End Try
        Return Result

    End Function

    ''' <summary>
    ''' Writes one ini value and returns True as soon as an attempt succeeds. After each failed
    ''' attempt it pauses 500 ms. The sixth failure leaves retrycount at 6 and returns False, after
    ''' roughly three seconds of pauses.
    ''' </summary>
    Public Function Put_Ini(ByVal sSection As String, ByVal sKeyName As String,
    ByVal sValue As String, ByVal sInifile As String) As Boolean


        Put_Ini = False
        Dim retry As Integer = 0
        Dim retrycount As Integer = 0
        While retry = 0
            retrycount = retrycount + 1
            '0213 retry the write in a while loop
            retry = WritePrivateProfileString(sSection, sKeyName, sValue, sInifile)
            If retry <> 0 Then
                Return True
            Else
                Threading.Thread.Sleep(500)
            End If
            If retrycount > 5 Then
                Return False
            End If
        End While
        Put_Ini = (retry <> 0)
    End Function


End Class
