Option Strict On
Option Explicit On

Partial Public Class _Default

    '''<summary>
    '''Status_TextBox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Status_TextBox As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Configuration_TextBox control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Configuration_TextBox As Global.System.Web.UI.WebControls.TextBox
End Class
