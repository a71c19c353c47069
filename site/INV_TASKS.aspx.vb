' Records a system's task actions, posted as XML, in the database. Form fields are read and
' XML_TASKS is deserialized into an array of TasksAction_Structure_Type. The call is refused on a
' parse error, an empty identity field, too few keys or a failed Cert_IsValid check. When DB_OK is
' true, DB_Do_System yields the system's ID and DB_DO_Tasks resolves each task to a Tasks_ID,
' which DB_Systems_TaskActions links to that system. The SQL_Transaction is then committed and the
' SQL_Connection closed.
Imports System.Web
Imports System.Web.Hosting

Partial Public Class INV_TASKS
    Inherits SOLMEREN
    Implements System.Web.SessionState.IRequiresSessionState


    Private Sub INV_Tasks_Load(sender As Object, e As EventArgs) Handles Me.Load

        Log("inv_tasks", Request.UserHostAddress, Request.ClientCertificate.Subject, "inv_tasks request")
        Log("connections", Request.UserHostAddress, Request.ClientCertificate.Subject, "inv_tasks request")

        Dim aDomainName As String = ""
        Dim aKEYS() As String
        Dim aXMLString As String = ""
        Dim aSystemName As String = ""
        Dim aUserName As String = ""
        Dim aXMLTasks() As SOLMEREN.TasksAction_Structure_Type

        Dim aValidation As String = ""

        aKEYS = Request.Form.AllKeys()
        For i As Integer = 0 To aKEYS.Length - 1
            Select Case aKEYS(i)
                Case "DomainName"
                    aDomainName = Request.Form(aKEYS(i))
                Case "SystemName"
                    aSystemName = Request.Form(aKEYS(i))
                Case "UserName"
                    aUserName = Request.Form(aKEYS(i))
                Case "XML_TASKS"
                    Try
                        aXMLString = Request.Form(aKEYS(i))
                        ' Deserialization happens while the keys are read. Malformed XML therefore
                        ' ends the request with "Fail: " and the parser's message before any other
                        ' check, including the certificate check.
                        aXMLTasks = XML.XMLToStruct(aXMLString, GetType(SOLMEREN.TasksAction_Structure_Type()))
                    Catch ex As Exception
                        Response.Write("Fail: " & ex.Message)
                        Response.Flush()
                        Response.End()
                        Exit Sub
                    End Try
            End Select
        Next


        ' At least four posted keys are required, the number of fields read above, and any extra
        ' key counts too. This path ends the response with an empty body.
        If aDomainName = "" Or aSystemName = "" Or aUserName = "" Or aKEYS.Length < 4 Then
            Log("inv_tasks", Request.UserHostAddress, Request.ClientCertificate.Subject, "403.7 - Missing or empty parameters in call")
            Response.Flush()
            Response.End()
            Exit Sub
        End If


        If Not Cert_IsValid(Request, aSystemName, aValidation) Then
            Log("inv_tasks", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Because: " & aValidation)
            Log("inv_tasks", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Host   : " & Request.UserHostAddress)
            Log("inv_tasks", Request.UserHostAddress, Request.ClientCertificate.Subject, "Invalid client certificate Cert   : " & Request.ClientCertificate.Subject)
            Log("inv_tasks", Request.UserHostAddress, Request.ClientCertificate.Subject, "Not allowed " & aValidation)
            Response.Write("405 Not Allowed")
            Response.Flush()
            Response.End()
            Exit Sub
        End If


        If DB_OK Then
            Log("inv_tasks", Request.UserHostAddress, Request.ClientCertificate.Subject, "DB Connection OK ")
            'Tasks
            If Not IsNothing(aXMLTasks) Then
                'Do System
                Dim aSystem_ID As Integer = DB_Do_System(True, aSystemName, Nothing)
                ' The system ID is written before the tasks, so the caller sees it even when no
                ' task is stored.
                Response.Write("System_ID: " & aSystem_ID.ToString)
                For Each aTask_Item In aXMLTasks
                    ' Tasks_ID is set on the item so that DB_Systems_TaskActions gets the task's
                    ' ID together with the rest of the item's fields.
                    aTask_Item.Tasks_ID = DB_DO_Tasks(aTask_Item.TaskName, aTask_Item.TaskDescription)
                    ' Only items for which DB_Systems_TaskActions returns True are echoed as
                    ' "DP_TASK:" lines and logged.
                    If DB_Systems_TaskActions(aSystem_ID, aTask_Item.Tasks_ID, aTask_Item) Then
                        Response.Write("DP_TASK: " & aTask_Item.TaskName & " " & aTask_Item.ItemName)
                        Log("inv_tasks", Request.UserHostAddress, Request.ClientCertificate.Subject, aTask_Item.TaskName & " " & aTask_Item.ItemName)
                    End If
                Next
            End If
            ' The commit runs whenever DB_OK is true, even when no XML_TASKS were posted.
            SQL_Transaction.Commit()
            SQL_Connection.Close()

        Else
            ' Without a database connection, only this log entry is made and the response ends
            ' empty.
            Log("inv_tasks", Request.UserHostAddress, Request.ClientCertificate.Subject, "No DB connection - check sql")
        End If


        Response.Flush()
        Response.End()


    End Sub

End Class
