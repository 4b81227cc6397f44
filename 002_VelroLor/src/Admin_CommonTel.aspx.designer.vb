Partial Public Class Admin_CommonTel

    '''<summary>
    '''CommonTel_Repeater 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents CommonTel_Repeater As System.Web.UI.WebControls.Repeater

    '''<summary>
    '''YTPage 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''若要进行修改，请将控件声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents YTPage As Wuqi.Webdiyer.AspNetPager
End Class
