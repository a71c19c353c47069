Option Strict On
Option Explicit On


Partial Public Class INV_SW
    
    '''<summary>
    '''form1 kontrol.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş alan.
    '''Değiştirmek için, alan bildirimini tasarımcı dosyasından kod-arkası dosyasına taşıyın.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''Profile özelliği.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş özellik.
    '''</remarks>
    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property
    
    '''<summary>
    '''ApplicationInstance özelliği.
    '''</summary>
    '''<remarks>
    '''Otomatik üretilmiş özellik.
    '''</remarks>
    Protected ReadOnly Property ApplicationInstance() As Global.System.Web.HttpApplication
        Get
            Return Me.Context.ApplicationInstance
        End Get
    End Property
End Class
