Partial Public Class Admin_AddComTemplate

    '''<summary>
    '''Navigation 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''如果修改了字段，则将声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Navigation As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''YTForm 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''如果修改了字段，则将声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents YTForm As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''RanNum 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''如果修改了字段，则将声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents RanNum As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''C_Name 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''如果修改了字段，则将声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_Name As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''C_Folder 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''如果修改了字段，则将声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_Folder As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''C_Money 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''如果修改了字段，则将声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_Money As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''C_Url 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''如果修改了字段，则将声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_Url As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''C_PreviewPic 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''如果修改了字段，则将声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_PreviewPic As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''C_Text 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''如果修改了字段，则将声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents C_Text As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Button1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''如果修改了字段，则将声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
End Class
