' Stand-in for Active Directory's rootDSE, which SOLMEREN.Get_X500MachineName binds with
' GetObject("LDAP://rootDSE"): Mono cannot bind that moniker. This module's GetObject, in the
' project's global namespace, is found before Microsoft.VisualBasic's. The object it answers
' gives defaultNamingContext for this machine's domain: the Web.config setting ADDomain, else the
' machine's DNS domain, else (none set, which Linux answers as "(none)") "localdomain".
Imports System.Configuration
Imports System.Net.NetworkInformation

Public Module RootDSE

    Public Function GetObject(PathName As String) As Object
        If Not PathName.Equals("LDAP://rootDSE", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Only LDAP://rootDSE can be bound here: " & PathName)
        End If
        Return New RootDSEEntry
    End Function

    Public Class RootDSEEntry
        Public Function [Get](Name As String) As Object
            If Name <> "defaultNamingContext" Then Throw New ArgumentException("No such attribute in rootDSE: " & Name)
            Dim Domain As String = ConfigurationManager.AppSettings("ADDomain")
            If String.IsNullOrEmpty(Domain) Then Domain = IPGlobalProperties.GetIPGlobalProperties().DomainName
            If String.IsNullOrEmpty(Domain) OrElse Domain = "(none)" Then Domain = "localdomain"
            Return "DC=" & String.Join(",DC=", Domain.Split("."c))
        End Function
    End Class

End Module
