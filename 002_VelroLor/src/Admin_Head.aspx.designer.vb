Partial Public Class Admin_Head

    '''<summary>
    '''WebIndex 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents WebIndex As Global.System.Web.UI.WebControls.HyperLink
    
    '''<summary>
    '''LoginInfo 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents LoginInfo As Global.System.Web.UI.WebControls.Label
    
End Class
