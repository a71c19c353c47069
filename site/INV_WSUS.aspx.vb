' Receives a client's Windows Update inventory as a posted XML array of WU_Structure_Type, checks
' the request and client certificate, and replaces that system's stored update list and history in
' the database. The Load handler carries the whole flow: it reads the form fields, converts the
' XML with XML.XMLToStruct, and rejects incomplete posts and invalid certificates. It then
' resolves or creates the system row and clears the old links and history for that system. Next it
' writes each update, its link to the system and its history entries, and finally commits
' SQL_Transaction and closes SQL_Connection. Each step's outcome is echoed to the client as plain
' text, and failures also go to the inv_wu log.
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Management
Imports System.DirectoryServices.ActiveDirectory
Imports System.Net.NetworkInformation
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Ionic.Zip
Imports System.Text.Encoding
Imports System.Security
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Profile

Partial Public Class INV_WSUS
    Inherits SOLMEREN

    Private Sub INV_WU_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim DomainName As String = ""
        Dim UserName As String = ""
        Dim SystemName As String = ""
        Dim Formkeys As String()
        Dim XML_WU_String As String
        ' Stays Nothing unless an XML_WU field is posted and converts; the database step checks
        ' for Nothing and then writes no update rows.
        Dim XML_WU As WU_Structure_Type()

        ' Logging to both inv_wu and the shared connections log before any check means rejected
        ' requests also leave a trace.
        Log("inv_wu", Request.UserHostAddress, Request.ClientCertificate.Subject, "inv_wu request")
        Log("connections", Request.UserHostAddress, Request.ClientCertificate.Subject, "inv_wu request")
        XML_WU_String = ""

        Formkeys = Request.Form.AllKeys
        ' Keys other than the four handled here are ignored, but they still count toward the
        ' Formkeys.Length test below.
        For index As Integer = 0 To Formkeys.Length - 1
            Select Case Formkeys(index)
                Case "DomainName"
                    DomainName = Request.Form(Formkeys(index))
                Case "SystemName"
                    SystemName = Request.Form(Formkeys(index))
                Case "UserName"
                    UserName = Request.Form(Formkeys(index))
                Case "XML_WU"
                    Try
                        XML_WU_String = Request.Form(Formkeys(index))
                        ' A conversion failure writes the exception message and ends the response
                        ' at once, before the parameter and certificate checks run.
                        XML_WU = CType(XML.XMLToStruct(XML_WU_String, GetType(WU_Structure_Type())), WU_Structure_Type())
                    Catch ex As Exception
                        Response.Write("DP_WU Fail: " & ex.Message)
                        Response.Flush()
                        Response.End()
                        Exit Sub
                    End Try
            End Select
        Next
        ' Four keys are the minimum for DomainName, SystemName, UserName and XML_WU. A post with
        ' only the three names has three keys and ends here with an empty reply, and only the log
        ' records why.
        If DomainName = "" Or SystemName = "" Or UserName = "" Or Formkeys.Length < 4 Then
            Log("inv_wu", Request.UserHostAddress, Request.ClientCertificate.Subject, "403.7 - Missing or empty parameters in call")
            Response.Flush()
            Response.End()
            Exit Sub
        End If
        ' Check the certificate
        Dim Reason As String = ""
        ' Cert_IsValid fills Reason, which goes only into the log lines; the client sees just 405
        ' Not Allowed.
        If Certificates.Cert_IsValid(Request, SystemName, Reason) = False Then
            Log("inv_wu", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Because: " & Reason)
            Log("inv_wu", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Host   : " & Request.UserHostAddress)
            Log("inv_wu", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Cert   : " & Request.ClientCertificate.Subject)
            Log("inv_wu", Request.UserHostAddress, Request.ClientCertificate.Subject, "Not allowed " & Reason)
            Response.Write("405 Not Allowed")
            Response.Flush()
            Response.End()
            Exit Sub
        End If

        If DB_OK = True Then
            Log("inv_wu", Request.UserHostAddress, Request.ClientCertificate.Subject, "DB Connection OK ")
            If IsNothing(XML_WU) <> True Then
                ' Passing True lets DB_Do_System create the row when SystemName is new; the
                ' returned id keys every later write for this request.
                Dim system_id As Integer = DB_Do_System(True, SystemName, Nothing) ' Get system ID. and create system if not exists.
                Response.Write("DP_WU System_ID: " & system_id.ToString & vbCrLf)
                Log("inv_wu", Request.UserHostAddress, Request.ClientCertificate.Subject, "DP_WU System_ID: " & system_id.ToString)
                ' Deleting before the loop makes each upload replace the system's previous update
                ' list and history instead of adding to it. Running these after the loop would
                ' erase the rows just written.
                DB_DO_Delete_Systems_WU(system_id)
                DB_DO_Delete_WU_History(system_id)
                For Each WU_X As WU_Structure_Type In XML_WU
                    If IsNothing(WU_X.Update_ID) = True Then
                        ' UpdateID is required
                        Continue For
                    End If

                    If DB_DO_WU(WU_X) = True Then ' Create WU if not exists.
                        ' This message has no vbCrLf, so the reply shows it on the same line as
                        ' the store-with-system message that follows.
                        Response.Write("DP_WU OK: " & WU_X.KBArticleIDs & " " & WU_X.Description)
                    Else
                        Response.Write("DP_WU Fail: " & WU_X.KBArticleIDs & " " & WU_X.Description)
                        Log("inv_wu", Request.UserHostAddress, Request.ClientCertificate.Subject, "DP_WU Fail: " & WU_X.KBArticleIDs)
                    End If
                    ' Runs whether or not DB_DO_WU succeeded, and WU_ID is read from WU_X after
                    ' that call.
                    If DB_DO_Systems_WU(system_id, CInt(WU_X.WU_ID), WU_X) = True Then
                        Response.Write("DP_WU store with system OK: " & system_id.ToString & " " & WU_X.KBArticleIDs & " " & WU_X.Description & vbCrLf)
                    Else
                        Response.Write("DP_WU store with system Fail: " & system_id.ToString & " " & WU_X.KBArticleIDs & " " & WU_X.Description & vbCrLf)
                        Log("inv_wu", Request.UserHostAddress, Request.ClientCertificate.Subject, "DP_WU store with system Fail: " & system_id.ToString & " " & WU_X.KBArticleIDs)
                    End If
                    If IsNothing(WU_X.History) Then ' If there is no history then skip 
                        Continue For
                    End If

                    ' Each history entry is stored on its own, so a failed entry is reported and
                    ' logged and the loop goes on to the next.
                    For H = 0 To WU_X.History.Length - 1
                        If DB_DO_WU_History(system_id, CInt(WU_X.WU_ID), WU_X.History(H)) = True Then
                            Response.Write("DP_WU history store with system OK: " & system_id.ToString & " " & WU_X.KBArticleIDs & " " & WU_X.Description & vbCrLf)
                        Else
                            Response.Write("DP_WU history store with system Fail: " & system_id.ToString & " " & WU_X.KBArticleIDs & " " & WU_X.Description & vbCrLf)
                            Log("inv_wu", Request.UserHostAddress, Request.ClientCertificate.Subject, "DP_WU history store with system Fail: " & system_id.ToString & " " & WU_X.KBArticleIDs)
                        End If
                    Next

                Next
            End If

            ' Commit runs once, after all updates, and also when XML_WU was Nothing and only the
            ' system lookup took place.
            SQL_Transaction.Commit()

            SQL_Connection.Close()
        Else
            ' Without a database the client gets an empty reply; only this log line shows why.
            Log("inv_wu", Request.UserHostAddress, Request.ClientCertificate.Subject, "No DB connection - check sql")
        End If

        Response.Flush() ' End the response here, No more data is expected
        Response.End()
    End Sub

    ''' <summary>
    ''' The CType cast throws if Context.Profile is not a DefaultProfile.
    ''' </summary>
    Protected ReadOnly Property Profile() As DefaultProfile
        Get
            Return CType(Me.Context.Profile, DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As HttpApplication
        Get
            Return Context.ApplicationInstance
        End Get
    End Property
End Class
