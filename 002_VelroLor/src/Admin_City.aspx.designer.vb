Option Strict On
Option Explicit On


Partial Public Class Admin_City

    '''<summary>
    '''Template_XmlDataSource 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Template_XmlDataSource As Global.System.Web.UI.WebControls.XmlDataSource

    '''<summary>
    '''YTForm 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents YTForm As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''C_Template_0 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_Template_0 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''C_IndexTemplate_0 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_IndexTemplate_0 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Navigation 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Navigation As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''CityRepeater 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents CityRepeater As Global.System.Web.UI.WebControls.Repeater
End Class
