Imports System.IO
Imports Xunit

Public Class IniPagesTests

    Private Shared Function Fields(SystemName As String, ParamArray More As String()) As Dictionary(Of String, String)
        Dim Result = Server.Identity(SystemName)
        For I As Integer = 0 To More.Length - 1 Step 2
            Result(More(I)) = More(I + 1)
        Next
        Return Result
    End Function

    <Fact>
    Public Sub Get_Answers_A_Value_Of_The_Share()
        Dim Body = Server.Post("Get.aspx", Fields("PC03", "IniFileName", "\Schedule\System.ini", "AppName", "deploy-product-information", "KeyName", "SQL_DB", "DefaultValue", "none"), Server.ClientCertificate("PC03"))
        Assert.Equal("SOLMEREN-Deploy", Body)
    End Sub

End Class
