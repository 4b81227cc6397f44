Imports System.Collections.Specialized
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Configuration

Partial Public Class _UserCenter_UserAlipayNotify
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' ReturnStatus holds the result text; it stays Nothing when a verified notice carries a status
    ''' other than the two paid statuses.
    ''' </summary>
    Public ReturnStatus As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '------------------------------------------
        '接收从支付宝发来的GET消息并验证是否是支付宝发来的消息
        '------------------------------------------
        Dim reqGet As ArrayList = GetRequestGet()
        ' The keys are read by position from the cached VirSet settings array, so their order in
        ' that array must stay fixed.
        Dim logistics_key As String = GetCache("VirSet")(12)      '物流密钥
        Dim security_code As String = GetCache("VirSet")(13)      '交易安全检验码
        Dim input_charset As String = "gb2312"        '字符编码格式 目前支持 gb2312 或 utf-8
        Dim sign_type As String = "MD5"               '加密方式 不需修改
        Dim transport As String = "http"              '访问模式,根据自己的服务器是否支持ssl访问，若支持请选择https；若不支持请选择http  

        ' An empty query string skips verification entirely and reports "no returned parameters".
        If reqGet.Count > 0 Then
            ' The notifier is given every raw key=value pair plus notify_id; its ResponseTxt and
            ' Mysign are what the check below relies on.
            Dim notify As New AlipayBase.AlipayNotify(reqGet, Request.QueryString("notify_id"), logistics_key, security_code, input_charset, sign_type, transport) '初始化
            Dim verifyResult As String = notify.ResponseTxt
            Dim mysign, sign As String
            Dim out_trade_no, total_fee, subject, body, buyer_email, trade_no, trade_status As String
            sign = Request.QueryString("sign")
            mysign = notify.Mysign
            ' Both checks must pass: the remote check must return "true", and the locally computed
            ' signature must equal the sign that was sent.
            If verifyResult = "true" AndAlso sign = mysign Then   '验证信息 成功:true;失败:false
                '------------------------------------------
                '验证成功 通知获取参数
                '------------------------------------------
                trade_no = Request.QueryString("trade_no")           '交易号
                out_trade_no = Strint(Request.QueryString("out_trade_no"))   '订单号
                total_fee = Request.QueryString("total_fee")         '订单金额
                subject = Request.QueryString("subject")             '订单名称
                body = Request.QueryString("body")                   '订单描述
                buyer_email = Request.QueryString("buyer_email")     '付款用户Email
                trade_status = Request.QueryString("trade_status")   '订单状态 
                ' Only TRADE_FINISHED and TRADE_SUCCESS credit the account.
                If Request.QueryString("trade_status") = "TRADE_FINISHED" OrElse Request.QueryString("trade_status") = "TRADE_SUCCESS" Then
                    ' Only a row with R_Mark=0 is fetched, so an order that has already been paid
                    ' is reported as not found.
                    Dim RechargeDt As DataTable = DbHelper.ExecuteDataset("Select Top 1 R_Amount,R_Mark,R_UserID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Recharge] Where R_Mark=0 And R_ID=" & out_trade_no).Tables(0)
                    If RechargeDt.Rows.Count > 0 Then
                        If RechargeDt.Rows(0).Item("R_Mark") = 0 Then
                            ' The order is marked paid before the credit is applied, so a repeated
                            ' notification for the same order finds no unmarked row and credits
                            ' nothing.
                            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Recharge] Set R_Mark=1,R_RechargeDate=GetDate() Where R_ID=" & out_trade_no)
                            ' The credit is the amount times VirSet(2); for example, 50 yuan with
                            ' a rate of 10 credits 500, tagged with the order number and yuan
                            ' amount.
                            VirtualConsume(0, RechargeDt.Rows(0).Item("R_Amount") * Strint(GetCache("VirSet")(2)), RechargeDt.Rows(0).Item("R_UserID"), "充值(订单号:" & out_trade_no & ",￥" & RechargeDt.Rows(0).Item("R_Amount") & "元)")
                        End If
                        ReturnStatus = "冲值成功"
                    Else
                        ReturnStatus = "未找到订单"
                    End If
                    RechargeDt.Dispose()
                    RechargeDt = Nothing
                Else '其他状态判断
                    ' Other statuses only echo the HTML-encoded status back and leave the order
                    ' untouched.
                    Response.Write("trade_status=" & Server.HtmlEncode(Request.QueryString("trade_status")))
                End If
            Else
                ReturnStatus = "验证失败"
            End If
        Else
            ReturnStatus = "无返回参数"
        End If
    End Sub
    ''' <summary>
    ''' GetRequestGet returns one "key=value" string per query key, in AllKeys order, for the
    ''' notifier's signature check.
    ''' </summary>
    Function GetRequestGet() As ArrayList
        Dim i As Integer = 0
        Dim coll As NameValueCollection
        Dim sArray As String()
        Dim ArrList As New ArrayList()
        coll = Request.QueryString
        sArray = coll.AllKeys
        For i = 0 To sArray.Length - 1
            ' Request.QueryString returns repeated values for one key joined by commas, so each
            ' key produces exactly one entry.
            ArrList.Add(sArray(i) & "=" & Request.QueryString(sArray(i)))
        Next
        Return ArrList
    End Function
End Class
