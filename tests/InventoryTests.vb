Imports Xunit

Public Class InventoryTests

    ''' <summary>
    ''' Builds a software record whose product code is the name in braces, with IsUpdate and
    ''' IsSystemComponent both '0'.
    ''' </summary>
    Private Shared Function Software(Name As String, Publisher As String) As SOLMEREN.SW_Rec_Type
        Dim SW As New SOLMEREN.SW_Rec_Type With {.DisplayName = Name, .Publisher = Publisher, .DisplayVersion = "1.0", .ProductCode = "{" & Name & "}", .IsUpdate = "0"c, .IsSystemComponent = "0"c}
        Return SW
    End Function

    <Fact>
    Public Sub INV_SW_Stores_Software_And_Features_Once()
        ' The first name goes through Inventory.Encoded, yet the final lookup searches for the
        ' plain text, so the stored name is expected unencoded.
        Dim SW = {Software(Inventory.Encoded("Tom & Jerry <Pro>"), "Acme"), Software("Editor", "Acme")}
        Dim Features = {New SOLMEREN.Feature_Rec_Type With {.Name = "NetFx3", .DisplayName = ".NET 3.5", .InstallState = "1"},
                        New SOLMEREN.Feature_Rec_Type With {.Name = "Telnet", .DisplayName = "Telnet Client", .InstallState = "2"}}
        ' Each test posts the same data twice and then counts rows, so a page that inserted again
        ' instead of reusing rows would fail the counts.
        For Each Repeat In {1, 2}
            Assert.Contains("Done Features SQL", Inventory.PostXml("INV_SW.aspx", "SW01", "XML_Feature", Features, "XML_SW", SW))
        Next
        Assert.Equal(2, Inventory.SystemRows("SW01", "Systems_Software").Count)
        Assert.Equal(2, Inventory.SystemRows("SW01", "Systems_Features").Count)
        ' One Software row for the name, though it was posted twice.
        Assert.Single(Inventory.Query("SELECT Software_ID FROM Software WHERE DisplayName = @p0", "Tom & Jerry <Pro>"))
    End Sub

    <Fact>
    Public Sub INV_TASKS_Stores_Task_Results_Once()
        ' Start and end times are sent with dots as separators.
        Dim Tasks = {New SOLMEREN.TasksAction_Structure_Type With {.TaskName = "Office", .ItemName = "setup.exe", .Action = "Install", .ExitCode = "0", .StartTime = "10.00.00", .EndTime = "10.05.00"},
                     New SOLMEREN.TasksAction_Structure_Type With {.TaskName = "Office", .ItemName = "patch.msp", .Action = "Install", .ExitCode = "3010", .StartTime = "10.05.00", .EndTime = "10.06.00"}}
        For Each Repeat In {1, 2}
            Assert.Contains("DP_TASK: Office patch.msp", Inventory.PostXml("INV_TASKS.aspx", "TK01", "XML_TASKS", Tasks))
        Next
        ' The stored times come back with colons, and exactly two rows exist after two posts of
        ' the two actions.
        Assert.Equal({"10:00:00", "10:05:00"}, Inventory.Query("SELECT StartTime FROM Systems_TaskActions a JOIN Systems s ON s.Systems_ID = a.Systems_ID WHERE s.SystemName = 'TK01' ORDER BY StartTime"))
        ' Both actions share one task name, which is stored as a single Tasks row.
        Assert.Single(Inventory.Query("SELECT Tasks_ID FROM Tasks WHERE Name = 'Office'"))
    End Sub

    <Fact>
    Public Sub INV_WSUS_Stores_Updates_Links_And_History_Once()
        ' The one history entry is shared by both updates; Operation 1 is expected to be stored
        ' with the text Install.
        Dim History = {New SOLMEREN.WU_History_Structure_Type With {.ActionTime = #2026-01-02 03:04:05#, .HResult = "0", .Operation = 1}}
        Dim Updates = {New SOLMEREN.WU_Structure_Type With {.Update_ID = "u-1", .Revision = "200", .Title = "KB1 update", .KBArticleIDs = "1", .IsInstalled = True, .IsWindowsUpdate = True, .History = History},
                       New SOLMEREN.WU_Structure_Type With {.Update_ID = "u-2", .Revision = "201", .Title = "KB2 update", .KBArticleIDs = "2", .IsManagedServer = True, .History = History}}
        For Each Repeat In {1, 2}
            Assert.Contains("DP_WU history store with system OK", Inventory.PostXml("INV_WSUS.aspx", "WU01", "XML_WU", Updates))
        Next
        ' Two update links and two history rows, although the history entry appears under both
        ' updates in both posts.
        Assert.Equal(2, Inventory.SystemRows("WU01", "Systems_WU").Count)
        Assert.Equal(2, Inventory.SystemRows("WU01", "WU_History").Count)
        Assert.Equal({"Install"}, Inventory.Query("SELECT DISTINCT OperationText FROM WU_History h JOIN Systems s ON s.Systems_ID = h.Systems_ID WHERE s.SystemName = 'WU01'"))
    End Sub

    ''' <summary>
    ''' Every hardware array is set, most of them empty; there is one BIOS and one disk, and two
    ''' processors from the same manufacturer.
    ''' </summary>
    Private Shared Function Hardware() As SOLMEREN.System_Rec_Type
        Return New SOLMEREN.System_Rec_Type With {.Manufacturer_Name = "Contoso", .Model = Inventory.Encoded("Model <7> & 'X'"), .Serial = "S-1", .OperatingSystem = "Windows 11", .ServicePack = "", .OSArchitecture = "64-bit", .OSVersion = "10.0", .OSReleaseID = "23H2",
            .BaseBoards_Rec_Array = {}, .Batteries_Rec_Array = {}, .BIOS_Rec_Array = {New SOLMEREN.BIOS_Type With {.Manufacturer = "Contoso", .Version = "1.2"}},
            .Enclosure_Rec_Array = {}, .KeyBoards_Rec_Array = {}, .LogicalDisk_Rec_Array = {New SOLMEREN.LogicalDisks_Type With {.DeviceID = "C:", .FileSystem = "NTFS", .Size = 100}},
            .MemDevice_Rec_Array = {}, .NetworkAdapters_Rec_Array = {}, .OnboardDevices_Rec_Array = {}, .ParallelPorts__Rec_Array = {}, .PhysicalDiskDrives_Rec_Array = {},
            .Processor_Rec_Array = {New SOLMEREN.Processor_Type With {.Manufacturer = "GenuineIntel", .Name = "CPU0"}, New SOLMEREN.Processor_Type With {.Manufacturer = "GenuineIntel", .Name = "CPU1"}},
            .SerialPorts_Rec_Array = {}, .SoundCards_Rec_Array = {}, .VideoAdapters_Rec_Array = {}}
    End Function

    <Fact>
    Public Sub Inv_HW_Stores_System_And_Hardware_Once_With_Shared_Manufacturers()
        Dim Rec As SOLMEREN.System_Rec_Type = Hardware()
        For Each Repeat In {1, 2}
            Assert.Contains("DP_HW OK SystemName: HW01", Inventory.PostXml("inv_HW.aspx", "HW01", "XML_HW", Rec))
        Next
        ' The model, encoded on the way in, is read back as plain text.
        Assert.Equal({"Model <7> & 'X'"}, Inventory.Query("SELECT Model FROM Systems WHERE SystemName = 'HW01'"))
        Assert.Equal({"GenuineIntel", "GenuineIntel"}, Inventory.Query("SELECT m.Manufacturer_Name FROM HW_Processors p JOIN Manufacturers m ON m.Manufacturers_ID = p.Manufacturers_ID JOIN Systems s ON s.Systems_ID = p.Systems_ID WHERE s.SystemName = 'HW01'"))
        ' The two processor rows point at one shared Manufacturers row.
        Assert.Single(Inventory.Query("SELECT Manufacturers_ID FROM Manufacturers WHERE Manufacturer_Name = 'GenuineIntel'"))
        Assert.Single(Inventory.SystemRows("HW01", "HW_BIOS"))
        Assert.Single(Inventory.SystemRows("HW01", "LogicalDisks"))

        ' A client that has no description asks for the stored one, which a new system lacks.
        Dim NewSystem As String = "HW" & Now.ToString("MMddHHmmss")
        Rec.AD_Description = "MISSING"
        ' NewSystem is built from the time to the second, so a later run posts a system not stored
        ' before; even with the description asked for, the post must succeed and store the BIOS
        ' row.
        Assert.Contains("DP_HW OK SystemName: " & NewSystem, Inventory.PostXml("inv_HW.aspx", NewSystem, "XML_HW", Rec))
        Assert.Single(Inventory.SystemRows(NewSystem, "HW_BIOS"))
    End Sub

    <Fact>
    Public Sub Inv_SystemAffinity_Stores_Users_And_Their_Affinity_Once()
        ' Affinity codes and last use times are sent as text.
        Dim Users = {New SOLMEREN.User_Rec_Type With {.UserName = "alice", .DomainName = "CORP", .Affinity_Code = "1", .LastUseTime = "2026-12-01 08:00:00"},
                     New SOLMEREN.User_Rec_Type With {.UserName = "bob", .DomainName = "CORP", .Affinity_Code = "2", .LastUseTime = "2026-12-02 08:00:00"}}
        For Each Repeat In {1, 2}
            ' Each answer must contain bob, the last of the two users.
            Assert.Contains("User: bob", Inventory.PostXml("inv_SystemAffinity.aspx", "AF01", "XML", Users))
        Next
        Assert.Equal(2, Inventory.SystemRows("AF01", "Systems_Users").Count)
        ' One Users row per user name and domain after both posts.
        Assert.Single(Inventory.Query("SELECT Users_ID FROM Users WHERE UserName = 'alice' AND DomainName = 'CORP'"))
    End Sub

    <Fact>
    Public Sub Inventory_Pages_Store_Nothing_When_A_Field_Is_Missing()
        ' Each form carries well-formed payloads; the loop then removes UserName and adds an empty
        ' Extra field.
        Dim Posts = {Inventory.Form("NF01", "XML_Feature", New SOLMEREN.Feature_Rec_Type() {}, "XML_SW", New SOLMEREN.SW_Rec_Type() {}),
                     Inventory.Form("NF01", "XML_TASKS", New SOLMEREN.TasksAction_Structure_Type() {}),
                     Inventory.Form("NF01", "XML_WU", New SOLMEREN.WU_Structure_Type() {}),
                     Inventory.Form("NF01", "XML_HW", Hardware()),
                     Inventory.Form("NF01", "XML", New SOLMEREN.User_Rec_Type() {})}
        ' Pages pairs with Posts by index, so the two arrays must stay in the same order.
        Dim Pages = {"INV_SW.aspx", "INV_TASKS.aspx", "INV_WSUS.aspx", "inv_HW.aspx", "inv_SystemAffinity.aspx"}
        For I As Integer = 0 To Pages.Length - 1
            Posts(I).Remove("UserName")
            Posts(I)("Extra") = ""
            ' Every page answers with an empty string and, as checked after the loop, stores no
            ' system for NF01.
            Assert.Equal("", Server.Post(Pages(I), Posts(I), Server.ClientCertificate("NF01")))
        Next
        Assert.Empty(Inventory.Query("SELECT Systems_ID FROM Systems WHERE SystemName = 'NF01'"))
    End Sub

End Class
