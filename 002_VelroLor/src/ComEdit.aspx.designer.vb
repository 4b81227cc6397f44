Option Strict On
Option Explicit On


Partial Public Class _UserCenter_ComEdit
    
    '''<summary>
    '''Container 控件。
    '''</summary>
    '''<remarks>
    '''此处为自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Container As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
