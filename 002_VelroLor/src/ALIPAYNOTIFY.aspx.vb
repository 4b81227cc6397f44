' Handles a payment notification posted to this page. Every posted form field becomes a
' "name=value" string, and these go to AlipayNotify together with notify_id and the partner and
' key read from indexes 12 and 13 of the cached VirSet array. The verification response and both
' signatures are logged to a file, and only a "true" response with a matching sign leads on to
' trade_status. A finished or successful trade marks the unmarked Recharge row for out_trade_no as
' done and passes its amount, times the rate at VirSet index 2, to VirtualConsume.
Imports AlipayBase
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data
Imports System.Configuration

Partial Public Class _ALIPAYNOTIFY
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' An empty POST gives a count of 0 and falls through to the last Else.
        Dim array_notify As ArrayList = GetRequestPost()
        Dim partner As String = GetCache("VirSet")(12)
        Dim security_code As String = GetCache("VirSet")(13)
        Dim input_charset As String = "gb2312"
        Dim sign_type As String = "MD5"
        Dim transport As String = "http"

        If array_notify.Count > 0 Then
            Dim aliapynotify As New AlipayNotify(array_notify, Request.Form("notify_id"), partner, security_code, input_charset, sign_type, transport)

            Dim responseTxt As String = aliapynotify.ResponseTxt
            Dim mysign As String = aliapynotify.Mysign
            Dim sign As String = Request.Form("sign")
            '打印log
            Dim log_text As String = "responseTxt=" + responseTxt + vbLf + " notify_url_log:sign=" + Request.Form("sign") + "&mysign=" + aliapynotify.Mysign + vbLf + " notify回来的参数：" + AlipayFunction.Create_linkstring(array_notify)
            ' The file name is the current time to the second plus ".txt", so two notifications
            ' within the same second produce the same path.
            AlipayFunction.log_result(Server.MapPath("log/" & DateTime.Now.ToString("yyyyMMddHHmmss")) & ".txt", log_text)
            ' If either check fails, the reply is "fail" and the database is not touched.
            If responseTxt = "true" AndAlso sign = mysign Then
                Dim trade_no As String = Request.Form("trade_no")
                ' out_trade_no passes through Strint and is then concatenated as the R_ID in both
                ' the select and the update.
                Dim out_trade_no As String = Strint(Request.Form("out_trade_no"))
                Dim total_fee As String = Request.Form("total_fee")
                Dim subject As String = Request.Form("subject")
                Dim body As String = Request.Form("body")
                Dim buyer_email As String = Request.Form("buyer_email")
                Dim trade_status As String = Request.Form("trade_status")
                ' Any other trade status still answers "success" (the inner Else), with no
                ' database change.
                If Request.Form("trade_status") = "TRADE_FINISHED" OrElse Request.Form("trade_status") = "TRADE_SUCCESS" Then
                    ' The R_Mark=0 filter means an order that was already processed returns no
                    ' rows and is answered with "fail".
                    Dim RComDT As DataTable = DbHelper.ExecuteDataset("Select Top 1 R_Amount,R_Mark,R_UserID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Recharge] Where R_Mark=0 And R_ID=" & out_trade_no).Tables(0)
                    If RComDT.Rows.Count > 0 Then
                        If RComDT.Rows(0)("R_Mark") = 0 Then
                            ' The row is marked before VirtualConsume runs.
                            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Recharge] Set R_Mark=1,R_RechargeDate=GetDate() Where R_ID=" & out_trade_no)
                            ' For example, R_Amount 50 with VirSet(2) set to "10" passes 500.
                            VirtualConsume(0, RComDT.Rows(0)("R_Amount") * Strint(GetCache("VirSet")(2)), RComDT.Rows(0)("R_UserID"), "充值(订单号:" + out_trade_no + ",￥" & RComDT.Rows(0)("R_Amount") & "元)")
                        End If
                        Response.Write("success")
                    Else
                        Response.Write("fail")
                    End If
                    RComDT.Dispose()
                    RComDT = Nothing
                Else
                    Response.Write("success")
                End If
            Else
                Response.Write("fail")
            End If
        Else
            Response.Write("无通知参数")
        End If
    End Sub

    ''' <summary>
    ''' Builds one unencoded "name=value" entry per form key, in AllKeys order.
    ''' </summary>
    Public Function GetRequestPost() As ArrayList
        Dim i As Integer = 0
        Dim coll As Collections.Specialized.NameValueCollection
        Dim requestarray As String()
        Dim array_notify As New ArrayList()

        coll = Request.Form
        requestarray = coll.AllKeys
        For i = 0 To requestarray.Length - 1
            array_notify.Add(requestarray(i) & "=" & Request.Form(requestarray(i)))
        Next
        Return array_notify

    End Function
End Class
