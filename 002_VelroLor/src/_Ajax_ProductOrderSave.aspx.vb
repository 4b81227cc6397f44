''' <summary>
''' Takes an Ajax order for one product. After the verification-code and login checks it reads the
''' form, checks the fields, looks up the product's owner, raises the product's order count by the
''' quantity and inserts the order row. Every outcome is a plain message written back, and any
''' failed check stops before the database is changed.
''' </summary>
Public Class _Ajax_ProductOrderSave
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Response.Charset = "gb2312"
        Call Comm.YTGlobal.CheckCode() '检查验证码
        Call Comm.YTGlobal.CheckLogin("请先登陆！") '检查登陆
        '获取基本信息
        Dim UserID As Integer = Comm.YTGlobal.Strint(System.Web.HttpContext.Current.Session(System.Configuration.ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        Dim ProductID As Integer = Comm.YTGlobal.Strint(Request.QueryString("ID"))
        ' Val parses the leading number and the Short conversion rounds, so "3.7" becomes 4 and
        ' "abc" becomes 0, which is refused below; a value above 32767 raises an overflow.
        Dim Quantity As Short = Val(Request.Form("quantity"))                   '数量
        Dim RealName As String = Comm.YTGlobal.ReplaceTitle(Request.Form("realname"))           '联系人
        Dim Tel As String = Comm.YTGlobal.ReplaceTitle(Request.Form("tel"))           '固定电话
        Dim Mobile As String = Comm.YTGlobal.ReplaceTitle(Request.Form("mobile"))           ' 移动电话
        Dim OText As String = Comm.YTGlobal.ReplaceText(Request.Form("text"))            '订单留言
        Dim Add As String = Left(Comm.YTGlobal.ReplaceTitle(Request.Form("add")), 100)             '收货地址
        If Quantity < 1 Then Response.Write("请填写数量。") : Exit Sub
        If RealName = "" Then Response.Write("请填写联系人。") : Exit Sub
        If Add = "" Then Response.Write("请填写收货地址。") : Exit Sub
        If Comm.YTGlobal.ReTest(Tel, "tel") = False Then Response.Write("电话号码不合法。") : Exit Sub
        If Comm.YTGlobal.ReTest(Mobile, "mobile") = False Then Response.Write("手机号码不合法。") : Exit Sub
        '获取商品基本信息
        Dim ComID As Integer = Convert.ToInt32(Data.DbHelper.ExecuteScalar(CommandType.Text, "Select P_ComID From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where P_ID=" & ProductID))
        If ComID = 0 Then Response.Write("参数错误。") : Exit Sub
        If ComID = UserID Then Response.Write("您不能订购自己的产品。") : Exit Sub
        '更新订购数量
        Call Data.DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Set P_CountOrder=P_CountOrder+" & Quantity & " Where P_ID=" & ProductID)
        Call Data.DbHelper.ExecuteNonQuery(ProductID, "Insert Into [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder] (O_UserID,O_PID,O_ComID,O_Quantity,O_RealName,O_Tel,O_Mobile,O_Text,O_Add) values (" & UserID & "," & ProductID & "," & ComID & "," & Quantity & ",'" & SqlLiteral(RealName) & "','" & SqlLiteral(Tel) & "','" & SqlLiteral(Mobile) & "','" & SqlLiteral(OText) & "','" & SqlLiteral(Add) & "')")
        ' The insert puts the new order's id into ProductID, and the number shown is that id padded to nine digits, so 42 becomes "000000042".
        Response.Write("恭喜您，订单提交成功！请与卖方联系相关细节！您也可以登陆会员中心，查看管理您的订单！订单编号为：" & Format(ProductID, "000000000"))
    End Sub

    ''' <summary>
    ''' Doubles single quotes so text fits inside the quoted SQL literals of the insert, e.g. O'Neil
    ''' becomes O''Neil; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Return Value.Replace("'", "''")
    End Function

End Class
