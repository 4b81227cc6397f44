' Handles the payment gateway's return call for a recharge order and puts a message in ReturnStr
' for the page to show. Page_Load reads the call's fields from the request and rejects it if any
' required field is blank. It then recomputes a 32-character MD5 over the fields in a fixed order
' plus a cached key, compares that with c_signstr, and checks the merchant number against the
' cached setting. Last, it loads the matching Recharge row and compares its amount and order date.
' Each failed check sets an error message and exits, so a check runs only when all earlier ones
' have passed.
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class _UserCenter_UserCncardNotify
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set to empty at the start of each request; every path through Page_Load then replaces it
    ''' with either an error text or the success link.
    ''' </summary>
    Public ReturnStr As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim c_mid As String = Request("c_mid")          '商户编号
        Dim c_order As String = Request("c_order")      '提交的订单号
        Dim c_orderamount As String = Request("c_orderamount")      '充值金额
        Dim c_ymd As String = Request("c_ymd")          '商户订单时间
        Dim c_transnum As String = Request("c_transnum")        '云通支付交易号
        Dim c_succmark As String = Request("c_succmark")        '支付是否成功Y成功 N失败 
        Dim c_moneytype As String = Request("c_moneytype")      '币种 0=人民币 
        Dim c_cause As String = Request("c_cause")              '充值失败原因，当支付失败时返回
        Dim c_memo1 As String = Request("c_memo1")        '商户提交的自定义数据1    原样返回 
        Dim c_memo2 As String = Request("c_memo2")        '商户提交的自定义数据2    原样返回 
        Dim c_signstr As String = Request("c_signstr")          '加密签名串 
        ReturnStr = ""
        ' A missing parameter gives Nothing, which also equals "" here; c_cause and both memo
        ' fields may be blank.
        If c_mid = "" OrElse c_order = "" OrElse c_orderamount = "" OrElse c_ymd = "" OrElse c_moneytype = "" OrElse c_transnum = "" OrElse c_succmark = "" OrElse c_signstr = "" Then
            ReturnStr = "支付信息有误"
            Exit Sub
        End If
        '验证数据合法性    
        Dim md5Str As String
        ' The order of concatenation must match the signing side exactly; empty memo fields add
        ' nothing to the string.
        md5Str = c_mid & c_order & c_orderamount & c_ymd & c_transnum & c_succmark & c_moneytype
        md5Str = md5Str & c_memo1 & c_memo2
        If YTGlobal.MD5(md5Str & YTGlobal.GetCache("VirSet")(18), 32) <> c_signstr Then
            ReturnStr = "签名验证失败"
            Exit Sub
        End If
        '验证支付者是否相符
        If YTGlobal.GetCache("VirSet")(17) <> c_mid Then
            ReturnStr = "提交的商铺编号有误"
            Exit Sub
        End If
        '验证订单
        Dim Table As DataTable = DbHelper.ExecuteDataset("Select Top 1 R_Amount,R_OrderDate,R_Mark,R_RechargeDate,R_UserID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Recharge] Where R_ID=" & YTGlobal.Strint(c_order)).Tables(0)
        If Table.Rows.Count = 0 Then
            Table.Dispose()
            Table = Nothing
            ReturnStr = "未找到该订单信息"
            Exit Sub
        ElseIf CDbl(Table.Rows(0)("R_Amount")) <> CDbl(c_orderamount) Then
            Table.Dispose()
            Table = Nothing
            ReturnStr = "支付金额有误"
            Exit Sub
        ElseIf CDate(Table.Rows(0)("R_OrderDate")).ToString("yyyyMMdd") <> c_ymd Then
            Table.Dispose()
            Table = Nothing
            ReturnStr = "订单时间有误"
            Exit Sub
        Else
            Table.Dispose()
            Table = Nothing
            ' Only the literal Y counts as success; c_order is HTML-encoded because it is echoed
            ' into the page.
            If c_succmark = "Y" Then
                ReturnStr = "充值成功,订单号(" & Server.HtmlEncode(c_order) & ")<br />" & "<a href=""" & YTGlobal.PageLink("UserRechargeList.aspx") & """>查看充值列表</a>"
            Else
                ReturnStr = "参数提交有误"
            End If
        End If
    End Sub

End Class
