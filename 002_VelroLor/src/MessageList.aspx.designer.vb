Option Strict On
Option Explicit On

Partial Public Class Admin_MessageList

    '''<summary>
    '''s_form control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents s_form As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''PageUrl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PageUrl As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''S_Type control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents S_Type As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''S_Key control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents S_Key As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Admin_MessageList_Repeater control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Admin_MessageList_Repeater As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''YTPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents YTPage As Global.Wuqi.Webdiyer.AspNetPager
End Class
