' Processes a card payment callback whose fields are read through Request by name. The code
' requires c_mid and the other core fields. It rebuilds a signature from nine fields plus the
' secret at VirSet index 18, checks it against c_signstr, and checks c_mid against VirSet index
' 17. The Recharge row for c_order must exist and match both the amount and the order date. An
' unmarked row is marked and credited only when c_succmark is "Y". Each failure writes a message
' and exits; otherwise the reply is a result/reURL fragment.
Imports VelroLor.Data
Imports VelroLor.Comm.YTGlobal
Imports System.Configuration

Partial Public Class _CNCARDNOTIFY
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Rate multiplies the order amount at the credit step; for example, R_Amount 20 with Rate
        ' 100 gives 2000.
        Dim Rate As Integer = Strint(GetCache("VirSet")(2))
        '解析返回结果
        Dim c_mid, c_order, c_orderamount, c_ymd, c_transnum, c_succmark, c_moneytype, c_cause, c_memo1, c_memo2, c_signstr As String '变量定义
        Dim tmpstr As String = GetCache("VirSet")(1) & GetCache("VirSet")(0)
        c_mid = Request("c_mid")
        c_order = Request("c_order")
        c_orderamount = Request("c_orderamount")
        c_ymd = Request("c_ymd")
        c_transnum = Request("c_transnum")
        c_succmark = Request("c_succmark")
        c_moneytype = Request("c_moneytype")
        c_cause = Request("c_cause")
        c_memo1 = Request("c_memo1")
        c_memo2 = Request("c_memo2")
        c_signstr = Request("c_signstr")
        If c_mid <> "" Then
            ' c_cause, c_memo1 and c_memo2 may be empty; every other field listed here is
            ' required.
            If c_order = "" OrElse c_orderamount = "" OrElse c_ymd = "" OrElse c_moneytype = "" OrElse c_transnum = "" OrElse c_succmark = "" OrElse c_signstr = "" Then Response.Write("支付信息有误") : Exit Sub
            '以下是签名验证，用于校验发来的信息是否有效（防止客户端乱传数据至您的主机链接）
            Dim src As String = ""
            ' The concatenation order is fixed and c_cause is left out, so the sender must hash
            ' exactly these fields in this order.
            src = c_mid & c_order & c_orderamount & c_ymd & c_transnum & c_succmark & c_moneytype & c_memo1 & c_memo2
            If MD5(src & GetCache("VirSet")(18), 32) <> c_signstr Then
                Response.Write("签名验证失败")
            Else
                If GetCache("VirSet")(17) <> c_mid Then
                    Response.Write("提交的商铺编号有误")
                Else
                    '处理充值到帐户
                    Dim RDT As DataTable = DbHelper.ExecuteDataset("Select Top 1 R_Amount,R_OrderDate,R_Mark,R_RechargeDate,R_UserID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Recharge] Where R_ID=" & Strint(c_order)).Tables(0)
                    If RDT.Rows.Count = 0 Then
                        RDT.Dispose() : RDT = Nothing
                        Response.Write("未找到该订单信息") : Exit Sub
                    Else
                        ' The comparison is numeric, so "20" and "20.00" count as equal.
                        If CDbl(RDT.Rows(0)("R_Amount")) <> CDbl(c_orderamount) Then
                            RDT.Dispose() : RDT = Nothing
                            Response.Write("支付金额有误") : Exit Sub
                        End If
                        ' c_ymd must equal the stored order date written as eight digits, year
                        ' then month then day.
                        If CDate(RDT.Rows(0)("R_OrderDate")).ToString("yyyyMMdd") <> c_ymd Then
                            RDT.Dispose() : RDT = Nothing
                            Response.Write("订单时间有误") : Exit Sub
                        End If
                        ' "N" passes this check; it leaves the row unmarked but still gets the
                        ' result reply.
                        If c_succmark <> "Y" And c_succmark <> "N" Then
                            RDT.Dispose() : RDT = Nothing
                            Response.Write("参数提交有误") : Exit Sub
                        End If
                        ' A non-zero R_Mark means the order was already handled, and the reply
                        ' includes R_RechargeDate.
                        If RDT.Rows(0)("R_Mark") <> 0 Then
                            Response.Write("此单已" & RDT.Rows(0)("R_RechargeDate").ToString() & "于成功充值过,请不要重复提交!") : RDT.Dispose() : RDT = Nothing : Exit Sub
                        Else
                            If c_succmark = "Y" Then
                                ' The row is marked before VirtualConsume runs.
                                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Recharge] Set R_Mark=1,R_RechargeDate=GetDate() Where R_ID=" & Strint(c_order))
                                VirtualConsume(0, RDT.Rows(0)("R_Amount") * Rate, RDT.Rows(0)("R_UserID"), "充值(订单号:" + c_order + ",￥" & RDT.Rows(0)("R_Amount") & "元)")
                            End If
                            RDT.Dispose() : RDT = Nothing
                            ' The return host comes from index 6 of the cached webset array.
                            Response.Write("<result>1</result><reURL>http://" & GetCache("webset")(6) & "/UserCenter/UserCncardNotify.aspx</reURL>")
                        End If
                    End If
                End If
            End If
        Else
            ' Reached when c_mid is empty.
            Response.Write("支付信息有误")
        End If
    End Sub

End Class
