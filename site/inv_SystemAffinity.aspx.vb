''' <summary>
''' Links the user accounts reported by a system to that system in the inventory database. The page
''' load reads the form and deserializes the "XML" field into an array of user records. It requires
''' domain, system and user names and at least four form keys, then checks the client certificate
''' against the system name. With a database connection it resolves the system ID, stores or looks
''' up each user, and links each one to the system. Finally it commits the base class's shared
''' transaction and closes its connection.
''' </summary>
Public Class INV_SystemAffinity
    Inherits SOLMEREN


#Region "Start"
    Private Sub INV_SystemAffinity_Load(sender As Object, e As EventArgs) Handles Me.Load
        Log("inv_systemaffinity", Request.UserHostAddress, Request.ClientCertificate.Subject, "inv_systemaffinity request")
        Log("connections", Request.UserHostAddress, Request.ClientCertificate.Subject, "inv_systemaffinity request")


        'read post parameters
        Dim P_DomainName As String = ""
        Dim Reason As String
        Dim XMLMSG As String
        Dim User_Rec() As User_Rec_Type = Nothing
        Dim P_SystemName As String = ""
        Dim P_UserName As String = ""
        XMLMSG = ""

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
                Case "XML"
                    Try
                        XMLMSG = Me.Request.Form(FormKeys(I))
                        ' The XML must describe an array of user records. A parse failure ends the
                        ' request with "Fail: " and the exception message.
                        User_Rec = CType(XMLToStruct(XMLMSG, GetType(User_Rec_Type())), User_Rec_Type())

                    Catch ex As Exception
                        Response.Write("Fail: " & ex.Message())
                        Response.Flush()
                        Response.End()

                        Exit Sub
                    End Try
            End Select
        Next
        'mandatory fields
        If P_DomainName = "" Or P_SystemName = "" Or P_UserName = "" Or FormKeys.Length < 4 Then
            ' Three non-empty names are not enough on their own: fewer than four form keys in
            ' total is refused with an empty body and only a log entry.
            Log("inv_systemaffinity", Request.UserHostAddress, Request.ClientCertificate.Subject, "403.7 - Missing or empty parameters in call")
            Response.Flush()
            Response.End()
            Exit Sub
        End If
        Reason = ""
        If Not Cert_IsValid(Request, P_SystemName, Reason) Then
            Log("inv_systemaffinity", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Because: " & Reason)
            Log("inv_systemaffinity", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Host   : " & Request.UserHostAddress)
            Log("inv_systemaffinity", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Cert   : " & Request.ClientCertificate.Subject)
            Log("inv_systemaffinity", Request.UserHostAddress, Request.ClientCertificate.Subject, "Not allowed " & Reason)
            Response.Write("405 Not Allowed")
            Response.Flush()
            Response.End()
            Exit Sub
        End If
        If DB_OK Then
            Log("inv_systemaffinity", Request.UserHostAddress, Request.ClientCertificate.Subject, "DB Connection OK ")
            ' When no "XML" field was posted, User_Rec stays Nothing, so only the commit and close
            ' run.
            If IsNothing(User_Rec) = False Then
                Dim System_ID As Integer = DB_Do_System(True, P_SystemName, Nothing)
                Response.Write("System_ID: " & System_ID.ToString & vbCrLf)

                For Each Rec As User_Rec_Type In User_Rec
                    ' Users_ID is filled from DB_Do_User before the link call, which receives the
                    ' same record. Only users whose link call returns True are echoed and logged.
                    Rec.Users_ID = DB_Do_User(Rec)
                    If DB_DO_System_User(System_ID, Rec) Then
                        Response.Write("User: " & Rec.UserName & " " & Rec.SID & vbCrLf)
                        Log("inv_systemaffinity", Request.UserHostAddress, Request.ClientCertificate.Subject, "User: " & Rec.UserName & " " & Rec.SID)
                    End If
                Next
            End If
            ' Commits everything written for this request in one step, then closes the connection
            ' owned by the base class.
            SQL_Transaction.Commit()
            SQL_Connection.Close()
        Else
            Log("inv_systemaffinity", Request.UserHostAddress, Request.ClientCertificate.Subject, "No DB connection - check sql")
        End If
        Response.Flush()
        Response.End()
    End Sub
#End Region
End Class
