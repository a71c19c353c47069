Imports System.Collections.Specialized

Public Class INV_HW
    Inherits SOLMEREN


#Region "Start"
    ''' <summary>
    ''' Handles a POST carrying one system's hardware inventory. It reads the form fields and checks
    ''' that they are present. It validates the client certificate against the posted system name.
    ''' Then it stores the system record and its per-device rows inside the shared transaction,
    ''' echoing progress back as plain text.
    ''' </summary>
    Private Sub INV_HW_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Every request is logged twice: once under the page's own log name and once under the
        ' shared "connections" log, before any input is checked.
        Log("inv_hw", Request.UserHostAddress, Request.ClientCertificate.Subject, "inv_hw request")
        Log("connections", Request.UserHostAddress, Request.ClientCertificate.Subject, "inv_hw request")


        'read post parameters
        Dim P_DomainName As String = ""
        Dim Reason As String
        Dim XMLMSG As String
        Dim Rec As New System_Rec_Type
        Dim P_SystemName As String = ""
        Dim P_UserName As String = ""
        XMLMSG = ""

        ' Only the four known keys are read and any others are ignored, but extra keys still count
        ' toward the FormKeys.Length < 4 check below.
        Dim FormKeys() As String = Me.Request.Form.AllKeys
        Dim I As Integer
        For I = 0 To FormKeys.Length - 1
            Select Case FormKeys(I)
                Case "DomainName"
                    P_DomainName = Me.Request.Form(FormKeys(I))
                Case "SystemName"
                    P_SystemName = Me.Request.Form(FormKeys(I))
                Case "UserName"
                    P_UserName = Me.Request.Form(FormKeys(I))
                Case "XML_HW"
                    Try
                        XMLMSG = Me.Request.Form(FormKeys(I))
                        ' XML_HW is deserialized into Rec. If it is absent, Rec stays a fresh
                        ' empty record and XMLMSG stays "", which later skips all database writes.
                        Rec = CType(XMLToStruct(XMLMSG, GetType(System_Rec_Type)), System_Rec_Type)

                    Catch ex As Exception
                        ' A deserialization failure ends the request with "Fail: " plus the
                        ' exception message, before the certificate or the database is touched.
                        Response.Write("Fail: " & ex.Message())
                        Response.Flush()
                        Response.End()

                        Exit Sub
                    End Try
            End Select
        Next
        'mandatory fields
        If P_DomainName = "" Or P_SystemName = "" Or P_UserName = "" Or FormKeys.Length < 4 Then
            ' The caller gets an empty body here; only the log says why. For example, posting just
            ' DomainName, SystemName and UserName gives three keys and is refused even though all
            ' three are non-empty.
            Log("inv_hw", Request.UserHostAddress, Request.ClientCertificate.Subject, "403.7 - Missing or empty parameters in call")
            Response.Flush()
            Response.End()
            Exit Sub
        End If
        Reason = ""
        ' Reason starts empty and is handed to Cert_IsValid; whatever it holds afterwards is
        ' written to the log, while the client sees only "405 Not Allowed".
        If Not Cert_IsValid(Request, P_SystemName, Reason) Then
            Log("inv_hw", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Because: " & Reason)
            Log("inv_hw", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Host   : " & Request.UserHostAddress)
            Log("inv_hw", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Cert   : " & Request.ClientCertificate.Subject)
            Log("inv_hw", Request.UserHostAddress, Request.ClientCertificate.Subject, "Not allowed " & Reason)
            Response.Write("405 Not Allowed")
            Response.Flush()
            Response.End()
            Exit Sub
        End If

        ' The commit and close below run whenever DB_OK is true, even when no XML was posted and
        ' nothing was written.
        If DB_OK Then
            Log("inv_hw", Request.UserHostAddress, Request.ClientCertificate.Subject, "DB Connection OK ")
            If XMLMSG <> "" Then
                ' The first call, with True and no record, yields the ID that keys every device
                ' row below. The second call, with False and the parsed record, is reported only
                ' when it returns a positive value.
                Dim System_ID As Integer = DB_Do_System(True, P_SystemName, Nothing)
                Response.Write("DP_HW OK System_ID: " & System_ID.ToString & vbCrLf)
                If DB_Do_System(False, P_SystemName, Rec) > 0 Then
                    Response.Write("DP_HW OK SystemName: " & P_SystemName & " " & vbCrLf)
                    Log("inv_hw", Request.UserHostAddress, Request.ClientCertificate.Subject, "DP_HW OK SystemName: " & P_SystemName & " " & vbCrLf)
                End If
                Dim cmds As New StringCollection
                Dim SQL As String
                cmds.Clear()
                ' Each DB_SQL_HW_* builder turns one device array of Rec into SQL strings tied to
                ' System_ID. All strings go into one collection so DB_do runs them together, in
                ' this category order.
                For Each SQL In DB_SQL_HW_BaseBoards(System_ID, Rec.BaseBoards_Rec_Array) : cmds.Add(SQL) : Next
                For Each SQL In DB_SQL_HW_Battery(System_ID, Rec.Batteries_Rec_Array) : cmds.Add(SQL) : Next
                For Each SQL In DB_SQL_HW_BIOS(System_ID, Rec.BIOS_Rec_Array) : cmds.Add(SQL) : Next
                For Each SQL In DB_SQL_HW_Enclosures(System_ID, Rec.Enclosure_Rec_Array) : cmds.Add(SQL) : Next
                For Each SQL In DB_SQL_HW_KeyBoards(System_ID, Rec.KeyBoards_Rec_Array) : cmds.Add(SQL) : Next
                For Each SQL In DB_SQL_HW_LogicalDisks(System_ID, Rec.LogicalDisk_Rec_Array) : cmds.Add(SQL) : Next
                For Each SQL In DB_SQL_HW_MemoryDevice(System_ID, Rec.MemDevice_Rec_Array) : cmds.Add(SQL) : Next
                For Each SQL In DB_SQL_HW_NetworkAdapters(System_ID, Rec.NetworkAdapters_Rec_Array) : cmds.Add(SQL) : Next
                For Each SQL In DB_SQL_HW_OnboardDevices(System_ID, Rec.OnboardDevices_Rec_Array) : cmds.Add(SQL) : Next
                For Each SQL In DB_SQL_HW_ParallelPorts(System_ID, Rec.ParallelPorts__Rec_Array) : cmds.Add(SQL) : Next
                For Each SQL In DB_SQL_HW_PhysicalDisks(System_ID, Rec.PhysicalDiskDrives_Rec_Array) : cmds.Add(SQL) : Next
                For Each SQL In DB_SQL_HW_Processors(System_ID, Rec.Processor_Rec_Array) : cmds.Add(SQL) : Next
                For Each SQL In DB_SQL_HW_SerialPorts(System_ID, Rec.SerialPorts_Rec_Array) : cmds.Add(SQL) : Next
                For Each SQL In DB_SQL_HW_SoundCards(System_ID, Rec.SoundCards_Rec_Array) : cmds.Add(SQL) : Next
                For Each SQL In DB_SQL_HW_VideoAdapters(System_ID, Rec.VideoAdapters_Rec_Array) : cmds.Add(SQL) : Next
                Dim SubSQL As String
                ' DB_do returns text per command, and each result is split into lines. Lines
                ' reporting the Unique_Manufacturer unique-key violation are dropped from the
                ' reply; every other line is echoed with a "DP_HW SQL: " prefix.
                For Each SQL In DB_do(cmds)
                    For Each SubSQL In SQL.Split(vbCrLf)
                        If SubSQL.Contains("Violation of UNIQUE KEY constraint 'Unique_Manufacturer'") Then

                            Continue For

                        End If
                        Response.Write("DP_HW SQL: " & SubSQL & vbCrLf)
                    Next
                Next
            End If
            ' Commits the transaction shared through the base class, then closes its connection;
            ' both belong to SOLMEREN, not to this page.
            SQL_Transaction.Commit()
            SQL_Connection.Close()
        Else
            Log("inv_hw", Request.UserHostAddress, Request.ClientCertificate.Subject, "No DB connection - check sql")
        End If
        Response.Flush()
        Response.End()
    End Sub
#End Region


End Class
