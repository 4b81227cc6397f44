Option Strict On
Option Explicit On


Partial Public Class Admin_CityAdmin

    '''<summary>
    '''YTForm 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents YTForm As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''C_ID 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_ID As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''C_Template 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_Template As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''C_IndexTemplate 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_IndexTemplate As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''C_WebSet_0 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_WebSet_0 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''C_WebSet_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_WebSet_1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''C_WebSet_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_WebSet_2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''C_WebSet_3 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_WebSet_3 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''C_WebSet_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_WebSet_4 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''C_WebSet_5 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_WebSet_5 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''C_WebSet_6 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_WebSet_6 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''C_WebSet_7 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_WebSet_7 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''C_WebSet_8 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_WebSet_8 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''C_WebSet_9 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_WebSet_9 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Button1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
End Class
