Option Strict On
Option Explicit On


Partial Public Class Admin_Options

    '''<summary>
    '''Admin_Options_Repeater 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Admin_Options_Repeater As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''XmlDataSource1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents XmlDataSource1 As Global.System.Web.UI.WebControls.XmlDataSource
End Class
