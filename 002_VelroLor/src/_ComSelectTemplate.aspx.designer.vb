Option Strict On
Option Explicit On


Partial Public Class _UserCenter_ComSelectTemplate

    '''<summary>
    '''YTForm 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents YTForm As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ComSelectTemplate_Repeater 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents ComSelectTemplate_Repeater As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''YTPage 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents YTPage As Global.Wuqi.Webdiyer.AspNetPager
End Class
