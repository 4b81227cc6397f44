Option Strict On
Option Explicit On


Partial Public Class Admin_NewsRecycler
    
    '''<summary>
    '''S_Form 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents S_Form As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''PageUrl 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents PageUrl As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''S_CID 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents S_CID As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''S_NID 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents S_NID As Global.System.Web.UI.WebControls.HiddenField
    
    '''<summary>
    '''S_Key 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents S_Key As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''S_Tj 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents S_Tj As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''S_Hdp 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents S_Hdp As Global.System.Web.UI.WebControls.CheckBox
    
    '''<summary>
    '''Admin_NewsRecycler_Repeater 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Admin_NewsRecycler_Repeater As Global.System.Web.UI.WebControls.Repeater
    
    '''<summary>
    '''YTPage 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents YTPage As Global.Wuqi.Webdiyer.AspNetPager
End Class
