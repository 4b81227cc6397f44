Option Strict On
Option Explicit On


Partial Public Class Admin_UpSet

    '''<summary>
    '''form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到后面的代码文件。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''UpSet_0 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到后面的代码文件。
    '''</remarks>
    Protected WithEvents UpSet_0 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''UpSet_1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到后面的代码文件。
    '''</remarks>
    Protected WithEvents UpSet_1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''UpSet_2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到后面的代码文件。
    '''</remarks>
    Protected WithEvents UpSet_2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''UpSet_3 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到后面的代码文件。
    '''</remarks>
    Protected WithEvents UpSet_3 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UpSet_4_str 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到后面的代码文件。
    '''</remarks>
    Protected WithEvents UpSet_4_str As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''UpSet_4 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到后面的代码文件。
    '''</remarks>
    Protected WithEvents UpSet_4 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''UpSet_5_str 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到后面的代码文件。
    '''</remarks>
    Protected WithEvents UpSet_5_str As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''UpSet_5 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到后面的代码文件。
    '''</remarks>
    Protected WithEvents UpSet_5 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Button1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到后面的代码文件。
    '''</remarks>
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
End Class
