Partial Public Class _UserCenter_UserEdit
    
    '''<summary>
    '''Container 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Container As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
