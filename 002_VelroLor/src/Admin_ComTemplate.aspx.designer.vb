Option Strict On
Option Explicit On

Partial Public Class Admin_ComTemplate

    '''<summary>
    '''Head1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前将上移声明。
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前将上移声明。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ComTemplate 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前将上移声明。
    '''</remarks>
    Protected WithEvents ComTemplate As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''SetDefaultTemplate 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前将上移声明。
    '''</remarks>
    Protected WithEvents SetDefaultTemplate As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''DelTemplate 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前将上移声明。
    '''</remarks>
    Protected WithEvents DelTemplate As Global.System.Web.UI.WebControls.Button
End Class
