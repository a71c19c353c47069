' Shared layout page whose Load handler does nothing.
Partial Public Class MasterPage
    Inherits System.Web.UI.MasterPage

    Private Sub MasterPage_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub
End Class
