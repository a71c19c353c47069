' Turns XML text back into the program's hardware, software, feature, user, task and update
' records, and undoes a token scheme that hides XML-special characters inside string fields.
' XML_Encode_String swaps each of the five characters & < > ' and the double quote for a fixed
' text token, and XML_Decode_String swaps the tokens back. XMLToStruct deserializes with
' XmlSerializer, then picks one per-record decode routine from the requested type's name. That
' routine walks every listed string field, including those in nested arrays, and restores the
' characters in place. Decoding only gives back the original text if the stored strings went
' through XML_Encode_String, because both routines share the same token table.
Imports System.Xml
Imports System.IO
Imports System.Xml.Serialization

Public Class XML
    ''' <summary>
    ''' Rewrites S in place through ByRef, so the caller's variable holds the encoded text
    ''' afterwards; for example "A&lt;B" becomes "AxFABC2B". None of the tokens contains any of the
    ''' five replaced characters, so no later replacement can alter an earlier token, and the order
    ''' of the steps does not change the result.
    ''' </summary>
    Public Shared Sub XML_Encode_String(ByRef S As String)
        ' A Nothing string stays Nothing, and an empty string passes through unchanged, so
        ' optional fields that were never set need no check by the caller.
        If Not IsNothing(S) Then
            S = S.Replace("&", "xFABC1")
            S = S.Replace("<", "xFABC2")
            S = S.Replace(">", "xFABC3")
            S = S.Replace("'", "xFABC4")
            S = S.Replace(Chr(34), "xFABC5")
        End If
    End Sub
    ''' <summary>
    ''' Reverses XML_Encode_String. For example "AxFABC1B" becomes "A&amp;B". The order of
    ''' the five replacements does not matter, because no restored character can form part of a
    ''' token.
    ''' </summary>
    Public Shared Sub XML_Decode_String(ByRef S As String)
        If Not IsNothing(S) Then
            S = S.Replace("xFABC1", "&")
            S = S.Replace("xFABC2", "<")
            S = S.Replace("xFABC3", ">")
            S = S.Replace("xFABC4", "'")
            S = S.Replace("xFABC5", Chr(34))
        End If
    End Sub
    ''' <summary>
    ''' Decodes the eleven listed string fields of every software record in the array. The array is
    ''' a reference, so the changes are made in the caller's array elements and nothing is returned.
    ''' There is no error handler here, so a Nothing array raises an exception to the caller.
    ''' </summary>
    Public Shared Sub XML_Decode_SW(SW() As SOLMEREN.SW_Rec_Type)
        Dim X As Integer = 0

        ' F only drives the loop count. Each field is reached through SW(X), so the ByRef call
        ' writes the decoded text into the array element itself and not into the loop variable's
        ' copy.
        For Each F In SW
            XML_Decode_String(SW(X).Profile)
            XML_Decode_String(SW(X).ParentName)
            XML_Decode_String(SW(X).ProductCode)
            XML_Decode_String(SW(X).Publisher)
            XML_Decode_String(SW(X).DisplayName)
            XML_Decode_String(SW(X).DisplayVersion)
            XML_Decode_String(SW(X).InstallDate)
            XML_Decode_String(SW(X).InstallLocation)
            XML_Decode_String(SW(X).InstallSource)
            XML_Decode_String(SW(X).LocalInstallSource)
            XML_Decode_String(SW(X).UninstallString)
            X += 1
        Next

    End Sub
    ''' <summary>
    ''' Decodes one system record: first its top-level string fields, then each nested device array
    ''' in turn. HW is ByRef so the decoded record reaches the caller's variable, even when that
    ''' argument is an Object that must be converted. Because there is no error handler, a Nothing
    ''' nested array raises an exception, and the arrays after it are left encoded.
    ''' </summary>
    Public Shared Sub XML_Decode_HW(ByRef HW As SOLMEREN.System_Rec_Type)
        Dim X As Integer = 0

        ' Only the fields named below are decoded; any other string field of the record keeps its
        ' tokens.
        XML_Decode_String(HW.ChassisType)


        XML_Decode_String(HW.OS_Description)
        XML_Decode_String(HW.AD_Description)
        XML_Decode_String(HW.DomainRole)
        XML_Decode_String(HW.Manufacturer_Name)
        XML_Decode_String(HW.Model)
        XML_Decode_String(HW.Serial)
        XML_Decode_String(HW.ProductKey)
        XML_Decode_String(HW.ProductKeyOEM)
        XML_Decode_String(HW.IEVersion)
        XML_Decode_String(HW.Version)
        XML_Decode_String(HW.SystemDrive)
        XML_Decode_String(HW.Memory)
        XML_Decode_String(HW.MemoryMax)
        XML_Decode_String(HW.MemoryBanks)
        XML_Decode_String(HW.MemoryBanks_Used)
        XML_Decode_String(HW.MemoryBanks_Free)
        XML_Decode_String(HW.OperatingSystem)
        XML_Decode_String(HW.OSArchitecture)
        XML_Decode_String(HW.OSVersion)
        XML_Decode_String(HW.OSReleaseID)
        XML_Decode_String(HW.ServicePack)


        ' X is reset before each nested array, because every block below uses it as the index into
        ' a different array, starting at element zero.
        X = 0
        For Each F In HW.BaseBoards_Rec_Array
            XML_Decode_String(HW.BaseBoards_Rec_Array(X).Manufacturer)
            XML_Decode_String(HW.BaseBoards_Rec_Array(X).Description)
            XML_Decode_String(HW.BaseBoards_Rec_Array(X).Product)
            XML_Decode_String(HW.BaseBoards_Rec_Array(X).Version)
            XML_Decode_String(HW.BaseBoards_Rec_Array(X).SerialNumber)
            X += 1
        Next

        X = 0
        ' Each block follows the same pattern as the base-board loop: F counts the elements, and X
        ' selects the element whose fields are written back.
        For Each F In HW.Batteries_Rec_Array
            XML_Decode_String(HW.Batteries_Rec_Array(X).Manufacturer)
            XML_Decode_String(HW.Batteries_Rec_Array(X).Description)
            XML_Decode_String(HW.Batteries_Rec_Array(X).DeviceID)
            XML_Decode_String(HW.Batteries_Rec_Array(X).Chemistry)
            XML_Decode_String(HW.Batteries_Rec_Array(X).Voltage)
            X += 1
        Next

        X = 0
        For Each F In HW.BIOS_Rec_Array
            XML_Decode_String(HW.BIOS_Rec_Array(X).Manufacturer)
            XML_Decode_String(HW.BIOS_Rec_Array(X).Description)
            XML_Decode_String(HW.BIOS_Rec_Array(X).Serial)
            XML_Decode_String(HW.BIOS_Rec_Array(X).Version)
            X += 1
        Next

        X = 0
        For Each F In HW.Enclosure_Rec_Array
            XML_Decode_String(HW.Enclosure_Rec_Array(X).Manufacturer)
            XML_Decode_String(HW.Enclosure_Rec_Array(X).Description)
            XML_Decode_String(HW.Enclosure_Rec_Array(X).ChassisType)
            XML_Decode_String(HW.Enclosure_Rec_Array(X).LockPresent)
            XML_Decode_String(HW.Enclosure_Rec_Array(X).SerialNumber)
            XML_Decode_String(HW.Enclosure_Rec_Array(X).ServicePhilosophy)
            X += 1
        Next

        X = 0
        For Each F In HW.KeyBoards_Rec_Array
            XML_Decode_String(HW.KeyBoards_Rec_Array(X).Manufacturer)
            XML_Decode_String(HW.KeyBoards_Rec_Array(X).Description)
            XML_Decode_String(HW.KeyBoards_Rec_Array(X).Layout)
            XML_Decode_String(HW.KeyBoards_Rec_Array(X).NumberOfFunctionKeys)
            X += 1
        Next

        X = 0
        For Each F In HW.LogicalDisk_Rec_Array
            XML_Decode_String(HW.LogicalDisk_Rec_Array(X).DeviceID)
            XML_Decode_String(HW.LogicalDisk_Rec_Array(X).FileSystem)
            X += 1
        Next

        X = 0
        For Each F In HW.MemDevice_Rec_Array
            XML_Decode_String(HW.MemDevice_Rec_Array(X).Manufacturer)
            XML_Decode_String(HW.MemDevice_Rec_Array(X).Description)
            XML_Decode_String(HW.MemDevice_Rec_Array(X).PartNumber)
            XML_Decode_String(HW.MemDevice_Rec_Array(X).BankLabel)
            XML_Decode_String(HW.MemDevice_Rec_Array(X).Size)
            XML_Decode_String(HW.MemDevice_Rec_Array(X).Speed)
            XML_Decode_String(HW.MemDevice_Rec_Array(X).FormFactor)
            XML_Decode_String(HW.MemDevice_Rec_Array(X).MemoryType)
            XML_Decode_String(HW.MemDevice_Rec_Array(X).DataWidth)
            XML_Decode_String(HW.MemDevice_Rec_Array(X).DeviceLocator)
            X += 1
        Next


        X = 0
        ' The network adapter record carries the most decoded fields here, covering addressing,
        ' DHCP, DNS and WINS text. Each of them is restored separately.
        For Each F In HW.NetworkAdapters_Rec_Array
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).Manufacturer)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).Description)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).MAC)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).IPv4_Address)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).IPv6_Address)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).IPv4_Subnet)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).IPv6_Subnet)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).IP_Default_Gateway)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).IP_Gateway_Cost_Metric)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).DHCP_Server)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).DHCP_LeaseObtained)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).DHCP_LeaseExpired)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).Netbios_Options)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).DNS_Domain)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).DNS_Hostname)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).DNS_Primary)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).DNS_Secondary)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).DNS_Tertiary)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).DNS_DomainSuffixSearchOrder)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).WINS_Primary)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).WINS_Secondary)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).Database_Path)
            XML_Decode_String(HW.NetworkAdapters_Rec_Array(X).Tcp_Window_Size)
            X += 1
        Next

        X = 0
        For Each F In HW.OnboardDevices_Rec_Array
            XML_Decode_String(HW.OnboardDevices_Rec_Array(X).Manufacturer)
            XML_Decode_String(HW.OnboardDevices_Rec_Array(X).Description)
            XML_Decode_String(HW.OnboardDevices_Rec_Array(X).PartNumber)
            XML_Decode_String(HW.OnboardDevices_Rec_Array(X).DeviceType)
            XML_Decode_String(HW.OnboardDevices_Rec_Array(X).SKUNumber)
            X += 1
        Next

        X = 0
        For Each F In HW.ParallelPorts__Rec_Array
            XML_Decode_String(HW.ParallelPorts__Rec_Array(X).Manufacturer)
            XML_Decode_String(HW.ParallelPorts__Rec_Array(X).Description)
            XML_Decode_String(HW.ParallelPorts__Rec_Array(X).DeviceID)
            X += 1
        Next

        X = 0
        For Each F In HW.PhysicalDiskDrives_Rec_Array
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).Name)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).Manufacturer)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).Description)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).Model)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).SerialNumber)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).FirmwareRevision)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).DeviceID)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).ConfigManagerErrorCode)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).Index)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).InterfaceType)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).MediaType)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).Partitions)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).PNPDeviceID)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).SCSIBus)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).SCSILogicalUnit)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).SCSIPort)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).SCSITargetId)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).Signature)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).Size)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).Status)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).TotalCylinders)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).TotalHeads)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).TotalSectors)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).TotalTracks)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).TracksPerCylinder)
            XML_Decode_String(HW.PhysicalDiskDrives_Rec_Array(X).SectorsPerTrack)

            X += 1
        Next

        X = 0
        ' Processor fields are all decoded as text, even those holding counts and speeds, since
        ' they are stored as strings that may carry tokens.
        For Each F In HW.Processor_Rec_Array
            XML_Decode_String(HW.Processor_Rec_Array(X).Systems_ID)
            XML_Decode_String(HW.Processor_Rec_Array(X).Manufacturer)
            XML_Decode_String(HW.Processor_Rec_Array(X).Name)
            XML_Decode_String(HW.Processor_Rec_Array(X).Description)
            XML_Decode_String(HW.Processor_Rec_Array(X).DeviceID)
            XML_Decode_String(HW.Processor_Rec_Array(X).ProcessorID)
            XML_Decode_String(HW.Processor_Rec_Array(X).Version)
            XML_Decode_String(HW.Processor_Rec_Array(X).Revision)
            XML_Decode_String(HW.Processor_Rec_Array(X).AddressWidth)
            XML_Decode_String(HW.Processor_Rec_Array(X).Architecture)
            XML_Decode_String(HW.Processor_Rec_Array(X).NumberOfCores)
            XML_Decode_String(HW.Processor_Rec_Array(X).NumberOfLogicalProcessors)
            XML_Decode_String(HW.Processor_Rec_Array(X).Availability)
            XML_Decode_String(HW.Processor_Rec_Array(X).ErrorCode)
            XML_Decode_String(HW.Processor_Rec_Array(X).Status)
            XML_Decode_String(HW.Processor_Rec_Array(X).CurrentClockSpeed)
            XML_Decode_String(HW.Processor_Rec_Array(X).MaximumClockSpeed)
            XML_Decode_String(HW.Processor_Rec_Array(X).ExternalClockSpeed)
            XML_Decode_String(HW.Processor_Rec_Array(X).DataWidth)
            XML_Decode_String(HW.Processor_Rec_Array(X).Family)
            XML_Decode_String(HW.Processor_Rec_Array(X).L2CacheSize)
            XML_Decode_String(HW.Processor_Rec_Array(X).L2CacheSpeed)
            XML_Decode_String(HW.Processor_Rec_Array(X).L3CacheSize)
            XML_Decode_String(HW.Processor_Rec_Array(X).L3CacheSpeed)
            XML_Decode_String(HW.Processor_Rec_Array(X).Level)
            XML_Decode_String(HW.Processor_Rec_Array(X).ProcessorType)
            XML_Decode_String(HW.Processor_Rec_Array(X).Role)
            XML_Decode_String(HW.Processor_Rec_Array(X).SocketDesignation)

            X += 1
        Next

        X = 0
        For Each F In HW.SerialPorts_Rec_Array
            XML_Decode_String(HW.SerialPorts_Rec_Array(X).Manufacturer)
            XML_Decode_String(HW.SerialPorts_Rec_Array(X).Description)
            XML_Decode_String(HW.SerialPorts_Rec_Array(X).DeviceID)
            XML_Decode_String(HW.SerialPorts_Rec_Array(X).ProviderType)
            X += 1
        Next

        X = 0
        For Each F In HW.SoundCards_Rec_Array
            XML_Decode_String(HW.SoundCards_Rec_Array(X).Manufacturer)
            XML_Decode_String(HW.SoundCards_Rec_Array(X).Description)
            XML_Decode_String(HW.SoundCards_Rec_Array(X).ProductName)
            X += 1
        Next

        X = 0
        For Each F In HW.VideoAdapters_Rec_Array
            XML_Decode_String(HW.VideoAdapters_Rec_Array(X).Manufacturer)
            XML_Decode_String(HW.VideoAdapters_Rec_Array(X).Description)
            XML_Decode_String(HW.VideoAdapters_Rec_Array(X).AdapterCompatibility)
            XML_Decode_String(HW.VideoAdapters_Rec_Array(X).AdapterRAM)
            XML_Decode_String(HW.VideoAdapters_Rec_Array(X).AdapterDAC_Type)
            XML_Decode_String(HW.VideoAdapters_Rec_Array(X).DriverVersion)
            XML_Decode_String(HW.VideoAdapters_Rec_Array(X).DriverDate)
            XML_Decode_String(HW.VideoAdapters_Rec_Array(X).DriverFiles)
            XML_Decode_String(HW.VideoAdapters_Rec_Array(X).VideoMode)
            XML_Decode_String(HW.VideoAdapters_Rec_Array(X).VideoProcessor)
            X += 1
        Next

    End Sub
    ''' <summary>
    ''' Decodes the four name and state fields of each feature record in place.
    ''' </summary>
    Public Shared Sub XML_Decode_Feature(FE() As SOLMEREN.Feature_Rec_Type)
        ' Any run-time error is skipped and execution continues at the next statement. The caller
        ' then gets no exception, and the array may come back only partly decoded.
        On Error Resume Next

        Dim X As Integer = 0
        For Each F In FE
            XML_Decode_String(FE(X).DisplayName)
            XML_Decode_String(FE(X).Name)
            XML_Decode_String(FE(X).Status)
            XML_Decode_String(FE(X).InstallState)
            X += 1
        Next
    End Sub
    ''' <summary>
    ''' Decodes the five listed fields of each user record in place. It uses the same resume-next
    ''' error handling as the feature routine.
    ''' </summary>
    Public Shared Sub XML_Decode_User(U() As SOLMEREN.User_Rec_Type)
        On Error Resume Next

        Dim X As Integer = 0
        For Each F In U
            XML_Decode_String(U(X).Affinity_Code)
            XML_Decode_String(U(X).DomainName)
            XML_Decode_String(U(X).LastUseTime)
            XML_Decode_String(U(X).SID)
            XML_Decode_String(U(X).UserName)
            X += 1
        Next
    End Sub
    ''' <summary>
    ''' Decodes the ten listed fields of each task action record in place, including the exit,
    ''' start, end and duration text.
    ''' </summary>
    Public Shared Sub XML_Decode_TaskAction(T() As SOLMEREN.TasksAction_Structure_Type)
        On Error Resume Next

        Dim X As Integer = 0
        For Each F In T
            XML_Decode_String(T(X).TaskName)
            XML_Decode_String(T(X).TaskDescription)
            XML_Decode_String(T(X).ItemName)
            XML_Decode_String(T(X).ItemDescription)
            XML_Decode_String(T(X).Action)
            XML_Decode_String(T(X).ExitCode)
            XML_Decode_String(T(X).ExitString)
            XML_Decode_String(T(X).StartTime)
            XML_Decode_String(T(X).EndTime)
            XML_Decode_String(T(X).DurationTime)
            X += 1
        Next

    End Sub
    ''' <summary>
    ''' Decodes each update record's ten top-level fields, and then the three fields of every entry
    ''' in its nested History array.
    ''' </summary>
    Public Shared Sub XML_Decode_WU(W() As SOLMEREN.WU_Structure_Type)
        On Error Resume Next
        Dim X As Integer = 0
        ' Y indexes the History array of the current update. It is reset to zero for each update,
        ' so every nested array is walked from its start.
        Dim Y As Integer

        For Each F In W
            XML_Decode_String(W(X).WU_ID)
            XML_Decode_String(W(X).Update_ID)
            XML_Decode_String(W(X).Revision)
            XML_Decode_String(W(X).MoreInfoUrls)
            XML_Decode_String(W(X).Category)
            XML_Decode_String(W(X).Title)
            XML_Decode_String(W(X).KBArticleIDs)
            XML_Decode_String(W(X).Description)
            XML_Decode_String(W(X).Deadline)
            XML_Decode_String(W(X).SupportUrl)

            Y = 0
            ' An update with no History entries leaves the field as Nothing. The check skips the
            ' nested loop in that case, so the outer loop goes on to the next update.
            If Not IsNothing(W(X).History) Then
                For Each F1 In W(X).History
                    XML_Decode_String(W(X).History(Y).HResult)
                    XML_Decode_String(W(X).History(Y).Operation_Text)
                    XML_Decode_String(W(X).History(Y).InstallServerType_Text)
                    Y += 1
                Next
            End If
            X += 1
        Next
    End Sub
    ''' <summary>
    ''' Deserializes xString as the given type and returns the result as Object, with any known
    ''' record type already decoded. For the software, feature, user, task and update routines the
    ''' caller must pass the array type, because those routines take arrays. The system routine
    ''' takes a single record.
    ''' </summary>
    Public Shared Function XMLToStruct(ByVal xString As String, ByVal type As System.Type) As Object
        XMLToStruct = Nothing

        Dim objXser As New XmlSerializer(type)
        ' The serializer reads the whole string through this reader. The text must be a complete
        ' XML document for the requested type.
        Dim objStrRdr As New StringReader(xString)

        ' Malformed XML or a type mismatch makes Deserialize throw. There is no handler here, so
        ' the exception reaches the caller before any decoding happens.
        XMLToStruct = objXser.Deserialize(objStrRdr)

        ' The routine is chosen by a substring of the type's full name. For example, the array
        ' type of SW_Rec_Type has a name containing "SW_Rec" and goes to XML_Decode_SW.
        ' System_Rec_Type does not contain "SW_Rec", so it falls through to the next test. A type
        ' that matches none of the branches is returned with its tokens still in place.
        If type.ToString.Contains("SW_Rec") Then
            ' The Object result is handed to a typed parameter, which depends on late-bound
            ' conversion. The array routines change the same array object that is returned.
            XML_Decode_SW(XMLToStruct)
        ElseIf type.ToString.Contains("System_Rec") Then
            ' XML_Decode_HW takes its argument ByRef, so the converted, decoded record is copied
            ' back into XMLToStruct before the function returns.
            XML_Decode_HW(XMLToStruct)
        ElseIf type.ToString.Contains("Feature_Rec") Then
            XML_Decode_Feature(XMLToStruct)
        ElseIf type.ToString.Contains("User_Rec") Then
            XML_Decode_User(XMLToStruct)
        ElseIf type.ToString.Contains("TasksAction_Structure_Type") Then
            XML_Decode_TaskAction(XMLToStruct)
        ElseIf type.ToString.Contains("WU_Structure_Type") Then
            ' Both the update records and their nested History entries are decoded before the
            ' object is returned.
            XML_Decode_WU(XMLToStruct)
        End If
    End Function
End Class
