Imports System.IO
Imports System.Xml.Serialization
Imports Mono.Data.Sqlite

''' <summary>Posts inventory XML as a client does, and reads what the SQL Server stand-in stored.</summary>
Public Module Inventory

    ''' <summary>
    ''' Builds the form with Form and posts it with the system's own client certificate.
    ''' </summary>
    Public Function PostXml(Page As String, SystemName As String, ParamArray Fields As Object()) As String
        Return Server.Post(Page, Form(SystemName, Fields), Server.ClientCertificate(SystemName))
    End Function

    ''' <summary>The identity fields and each named record array serialized as the client does.</summary>
    Public Function Form(SystemName As String, ParamArray Fields As Object()) As Dictionary(Of String, String)
        Dim Result = Server.Identity(SystemName)
        ' Fields alternate a field name and an object; each object is serialized with
        ' XmlSerializer for its runtime type and the XML becomes that field's value, replacing any
        ' identity field of the same name.
        For I As Integer = 0 To Fields.Length - 1 Step 2
            Dim Writer As New StringWriter
            Call New XmlSerializer(Fields(I + 1).GetType()).Serialize(Writer, Fields(I + 1))
            Result(CStr(Fields(I))) = Writer.ToString()
        Next
        Return Result
    End Function

    Public Function Encoded(Text As String) As String
        XML.XML_Encode_String(Text)
        Return Text
    End Function

    ''' <summary>The first column of each row the query answers, as text.</summary>
    Public Function Query(Sql As String, ParamArray Values As Object()) As List(Of String)
        Dim Result As New List(Of String)
        ' Opens the SQLite file in the run folder under Server.Root afresh on every call.
        Using Db As New SqliteConnection("Data Source=" & Path.Combine(Server.Root, "run", "SOLMEREN-Deploy.sqlite")), Command As SqliteCommand = Db.CreateCommand()
            Db.Open()
            Command.CommandText = Sql
            ' Values bind in order as @p0, @p1 and so on, matching the names the queries use.
            For I As Integer = 0 To Values.Length - 1
                Command.Parameters.AddWithValue("@p" & I, Values(I))
            Next
            Using Reader As SqliteDataReader = Command.ExecuteReader()
                While Reader.Read()
                    ' Convert.ToString turns a NULL column (DBNull) into an empty string.
                    Result.Add(Convert.ToString(Reader.GetValue(0)))
                End While
            End Using
        End Using
        Return Result
    End Function

    Public Function SystemRows(SystemName As String, Table As String) As List(Of String)
        ' Table is pasted into the SQL as text, so only table names may be passed; each returned
        ' rowid is one row of that table joined to the named system.
        Return Query("SELECT t.rowid FROM " & Table & " t JOIN Systems s ON s.Systems_ID = t.Systems_ID WHERE s.SystemName = @p0", SystemName)
    End Function

End Module
