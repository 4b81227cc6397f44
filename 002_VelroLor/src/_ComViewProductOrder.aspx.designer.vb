Option Strict On
Option Explicit On

Partial Public Class _ComViewProductOrder

    '''<summary>
    '''Table1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Table1 As Global.System.Web.UI.WebControls.Table

    '''<summary>
    '''orderid 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents orderid As Global.System.Web.UI.WebControls.TableCell

    '''<summary>
    '''orderdate 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents orderdate As Global.System.Web.UI.WebControls.TableCell

    '''<summary>
    '''productname 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents productname As Global.System.Web.UI.WebControls.TableCell

    '''<summary>
    '''price 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents price As Global.System.Web.UI.WebControls.TableCell

    '''<summary>
    '''quantity 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents quantity As Global.System.Web.UI.WebControls.TableCell

    '''<summary>
    '''logisticstype 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents logisticstype As Global.System.Web.UI.WebControls.TableCell

    '''<summary>
    '''count 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents count As Global.System.Web.UI.WebControls.TableCell

    '''<summary>
    '''realname 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents realname As Global.System.Web.UI.WebControls.TableCell

    '''<summary>
    '''tel 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents tel As Global.System.Web.UI.WebControls.TableCell

    '''<summary>
    '''mobile 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents mobile As Global.System.Web.UI.WebControls.TableCell

    '''<summary>
    '''zip 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents zip As Global.System.Web.UI.WebControls.TableCell

    '''<summary>
    '''add 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents [add] As Global.System.Web.UI.WebControls.TableCell

    '''<summary>
    '''text 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改前请先将控件的声明从设计器文件移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents text As Global.System.Web.UI.WebControls.TableCell
End Class
