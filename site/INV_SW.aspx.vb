Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.Environment
Imports System.Net.Dns
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Page that receives a machine's Windows feature and software inventory as XML. It checks the
''' client certificate and stores the inventory per system in committed phases.
''' </summary>
Public Class INV_SW
    Inherits SOLMEREN
    Implements System.Web.SessionState.IRequiresSessionState

    Private Sub INV_SW_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Entries carry the client certificate subject so inventory calls can be traced to the
        ' presenting machine.
        Log("connections", Request.UserHostAddress, Request.ClientCertificate.Subject, "inv_sw request")
        Log("inv_sw", Request.UserHostAddress, Request.ClientCertificate.Subject, "inv_sw request")
        Dim DomainName As String = ""
        Dim XMLIN As String
        Dim Feature_Recs As Feature_Rec_Type()
        Dim Keys As String()
        Dim SW_Recs As SW_Rec_Type()
        Dim SystemName As String = ""
        Dim UserName As String = ""
        XMLIN = ""
        ' XML_Feature and XML_SW are deserialized by XML.XMLToStruct into record arrays. A
        ' deserialization error is logged and the response is ended with no body.
        Keys = Request.Form.AllKeys
        For I As Integer = 0 To Keys.Length - 1
            Select Case Keys(I)
                Case "DomainName"
                    DomainName = Request.Form(Keys(I))
                Case "SystemName"
                    SystemName = Request.Form(Keys(I))
                Case "UserName"
                    UserName = Request.Form(Keys(I))
                Case "XML_Feature"
                    Try
                        XMLIN = Request.Form(Keys(I))
                        Feature_Recs = XML.XMLToStruct(XMLIN, GetType(Feature_Rec_Type()))
                    Catch ex As Exception
                        Log("inv_sw", Request.UserHostAddress, Request.ClientCertificate.Subject, "XML Feature deserialize error: " + ex.Message)
                        Response.Flush()
                        Response.End()
                    End Try
                Case "XML_SW"
                    Try
                        XMLIN = Request.Form(Keys(I))
                        SW_Recs = XML.XMLToStruct(XMLIN, GetType(SW_Rec_Type()))
                    Catch ex As Exception
                        Log("inv_sw", Request.UserHostAddress, Request.ClientCertificate.Subject, "XML SW deserialize error: " + ex.Message)
                        Response.Flush()
                        Response.End()
                        Exit Sub
                    End Try
            End Select
        Next
        ' Besides the three names, at least five form keys are required, matching the three names
        ' plus the two XML fields. Failure ends the response without a body.
        If DomainName = "" Or SystemName = "" Or UserName = "" Or Keys.Length() < 5 Then
            Log("inv_sw", Request.UserHostAddress, Request.ClientCertificate.Subject, "403.7 - Missing or empty parameters in call")
            Response.Flush()
            Response.End()
            Exit Sub
        End If

        Dim Reason As String = ""

        ' Reason is logged alongside the host and certificate subject when the certificate check
        ' for SystemName fails, and the caller gets "405 Not Allowed".
        If Not Certificates.Cert_IsValid(Request, SystemName, Reason) Then
            Log("inv_sw", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Because: " + Reason)
            Log("inv_sw", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Host   : " + Request.UserHostAddress)
            Log("inv_sw", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Cert   : " + Request.ClientCertificate.Subject)
            Log("inv_sw", Request.UserHostAddress, Request.ClientCertificate.Subject, "Not allowed " + Reason)
            Response.Write("405 Not Allowed")
            Response.Flush()
            Response.End()
            Exit Sub
        End If



        If DB_OK Then
            Log("inv_sw", Request.UserHostAddress, Request.ClientCertificate.Subject, "DB Connection OK ")
            ' Both arrays must have been deserialized; otherwise nothing is written, though the
            ' final commit and close still run.
            If IsNothing(Feature_Recs) = False And IsNothing(SW_Recs) = False Then
                Dim System_ID As Integer
                ' DB_Do_System yields the System_ID that keys every later statement. Each phase is
                ' then committed and a fresh snapshot transaction begun, so a failure in a later
                ' phase leaves earlier phases committed. SQL Server must allow snapshot isolation
                ' for these transactions.
                System_ID = DB_Do_System(True, SystemName, Nothing)
                Response.Write("System_ID: " + System_ID.ToString() + " " + vbCrLf)
                SQL_Transaction.Commit()
                SQL_Transaction = SQL_Connection.BeginTransaction(IsolationLevel.Snapshot)
                Response.Write("Doing Features delete SQL " + Now.ToString() + vbCrLf)
                ' The batch starts with a DELETE of all feature rows for this system, followed by
                ' DB_SQL_Features statements for each feature with a DisplayName. Running them
                ' together via DB_do replaces the feature list wholesale. For example, three
                ' features, one without DisplayName, give the delete plus statements for two
                ' features.
                Dim Feature_SQL As New StringCollection
                Feature_SQL.Clear()
                Feature_SQL.Add("DELETE FROM [Systems_Features] WHERE Systems_ID = '" + System_ID.ToString() + "'")
                For Each Feature_Rec As Feature_Rec_Type In Feature_Recs
                    If IsNothing(Feature_Rec.DisplayName) = False Then
                        Response.Write("Feature: " + Feature_Rec.DisplayName + vbCrLf)
                        For Each S As String In DB_SQL_Features(System_ID, Feature_Rec.Name, Feature_Rec.DisplayName, Feature_Rec.InstallState, Feature_Rec.Status)
                            Feature_SQL.Add(S)
                        Next
                    End If
                Next
                Response.Write("Done Features delete SQL " + Now.ToString() + vbCrLf)
                SQL_Transaction.Commit()
                SQL_Transaction = SQL_Connection.BeginTransaction(IsolationLevel.Snapshot)
                Response.Write("Doing Features SQL " + Now.ToString() + vbCrLf)
                DB_do(Feature_SQL)
                Response.Write("Done Features SQL " + Now.ToString() + vbCrLf)
                SQL_Transaction.Commit()
                SQL_Transaction = SQL_Connection.BeginTransaction(IsolationLevel.Snapshot)
                Response.Write("Doing Deactivate SQL " + Now.ToString() + vbCrLf)
                ' Deactivation is committed as its own phase before any software is recorded
                ' again.
                DB_Deactivate_All_Software(System_ID)
                Response.Write("Done Deactivets SQL " + Now.ToString() + vbCrLf)
                SQL_Transaction.Commit()
                SQL_Transaction = SQL_Connection.BeginTransaction(IsolationLevel.Snapshot)
                ' First pass: each named record is copied, given the Software_ID returned by
                ' DB_Do_Software, and stored back. This lets the second pass use the ID.
                For SW_idx As Integer = 0 To SW_Recs.Length - 1
                    If IsNothing(SW_Recs(SW_idx).DisplayName) = False Then
                        Response.Write("DP_SW update software: " + Now.ToString() + " " + SW_Recs(SW_idx).DisplayName + vbCrLf)
                        Dim SW_Rec As SW_Rec_Type = SW_Recs(SW_idx)
                        SW_Rec.Software_ID = DB_Do_Software(SW_Rec)
                        SW_Recs(SW_idx) = SW_Rec
                    End If
                Next
                SQL_Transaction.Commit()
                SQL_Transaction = SQL_Connection.BeginTransaction(IsolationLevel.Snapshot)
                For SW_idx As Integer = 0 To SW_Recs.Length - 1
                    If IsNothing(SW_Recs(SW_idx).DisplayName) = False Then
                        Response.Write("DP_SW: " + Now.ToString() + " " + SW_Recs(SW_idx).DisplayName + vbCrLf)
                        ' IsUpdate "1" routes the record to the updates routine. Any other value,
                        ' including Nothing (which VB compares as empty), goes to
                        ' DB_Do_Systems_Software.
                        If SW_Recs(SW_idx).IsUpdate <> "1" Then
                            DB_Do_Systems_Software(SW_Recs(SW_idx), System_ID)
                        Else
                            DB_Do_Systems_Software_Updates(SW_Recs(SW_idx), System_ID)
                        End If
                    End If
                Next
            End If
        Else
            Log("inv_sw", Request.UserHostAddress, Request.ClientCertificate.Subject, "No DB connection - check sql")
        End If

        ' This final commit covers the second-pass links. It also runs when DB_OK is false or the
        ' arrays were missing, committing whatever transaction is open before closing and ending
        ' the response.
        SQL_Transaction.Commit()
        SQL_Connection.Close()
        Response.Flush()
        Response.End()

    End Sub
End Class
