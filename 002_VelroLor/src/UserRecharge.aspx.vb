' Starts a recharge for the signed-in user. Page_Load reads the payment method T from the query
' string and the amount from the posted Money field, then loads the user's contact details. For
' amounts of at least 10 it records a pending recharge row. It then builds either an Alipay link
' or a signed card-gateway form into Recharge_url. Every other public field is also filled during
' the load.
Imports System
Imports System.Configuration
Imports System.Data
Imports VelroLor.Comm
Imports VelroLor.Data
Public Class _UserCenter_UserRecharge
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' T selects the payment method: 1 is Alipay and any other positive value is the card gateway.
    ''' Amount is the whole-number sum taken from the form.
    ''' </summary>
    Public T, Amount As Integer
    Public U_UserName, U_Email, U_Tel, U_QQ As String
    ''' <summary>
    ''' Holds finished HTML, either an anchor or a set of hidden inputs plus a submit button. It
    ''' stays Nothing unless a recharge was started.
    ''' </summary>
    Public Recharge_url As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs first, so the session user ID read below belongs to a logged-in user. The script
        ' sends others to login with a return page.
        Call YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=UserCenter/UserRecharge.aspx'</script>")
        Dim RechargeID, Proportion As Integer
        Dim UserID As Integer = YTGlobal.Strint(Session.Item(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        T = YTGlobal.Strint(Request.QueryString("T"))
        Amount = YTGlobal.Strint(Request.Form("Money"))
        ' VirSet entry 2 is the credit rate. For example, with an Amount of 50 and a Proportion of
        ' 10, the stored R_Virtual is 500.
        Proportion = YTGlobal.Strint(YTGlobal.GetCache("VirSet")(2))
        Dim dr As DataTable
        ' Expects a matching user row, because Rows(0) is read without a count check. The user ID
        ' comes from session state, not from the request.
        dr = DbHelper.ExecuteDataset("Select U_UserName,U_Email,U_Tel,U_QQ From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & UserID).Tables(0)
        U_UserName = dr.Rows(0)("U_UserName").ToString
        U_Email = dr.Rows(0)("U_Email").ToString
        U_Tel = dr.Rows(0)("U_Tel").ToString
        U_QQ = dr.Rows(0)("U_QQ").ToString
        dr.Dispose()
        ' Both conditions must hold. With T of 0, or an Amount of 9, nothing is inserted and no
        ' payment markup is produced.
        If T > 0 And Amount >= 10 Then
            ' RechargeID goes into the insert call and is later sent to both gateways as the order
            ' number.
            DbHelper.ExecuteNonQuery(RechargeID, "Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "Recharge] (R_UserID,R_Amount,R_Virtual) Values (" & UserID & "," & Amount & "," & Amount * Proportion & ")")
            If T = 1 Then '支付宝
                Dim PID As String = YTGlobal.GetCache("VirSet")(13)
                Dim input_charset As String = "gb2312"
                Dim signType As String = "MD5"
                Dim body As String = YTGlobal.GetCache("VirSet")(11)
                Dim notify_url As String = "http://" & YTGlobal.GetCache("webset")(6) & "/AlipayNotify.aspx"
                Dim return_url As String = "http://" & YTGlobal.GetCache("webset")(6) & "/UserCenter/UserAlipayNotify.aspx"
                Dim show_url As String = "http://" & YTGlobal.GetCache("webset")(6)

                Dim Recharge_text, Recharge_link As String
                ' The same site host from webset entry 6 builds the return, notify and show URLs.
                ' The item title joins webset entry 0 and VirSet entry 0.
                Dim service As New AlipayBase.AlipayService(YTGlobal.GetCache("VirSet")(12), YTGlobal.GetCache("VirSet")(11), "http://" & YTGlobal.GetCache("webset")(6) & "/UserCenter/UserAlipayNotify.aspx", "http://" & YTGlobal.GetCache("webset")(6) & "/AlipayNotify.aspx", "http://" & YTGlobal.GetCache("webset")(6), RechargeID, YTGlobal.GetCache("webset")(0) & YTGlobal.GetCache("VirSet")(0), YTGlobal.GetCache("webset")(0) & YTGlobal.GetCache("VirSet")(0), Amount, "bankPay", "CMB", "", "", "", "", "", "", "", PID, input_charset, signType)
                Recharge_text = service.Create_url
                Recharge_link = "<a href=" & Recharge_text & "><img border='0' src='img/alipay.gif' /></a>"
                Recharge_url = "<a href=""" & Recharge_text & """ target=""_blank"" style=""color:#fff;display:block;width:160px; background:url(Images/but_new.gif); line-height:29px; border:1px #BB3E00 solid; font-size:14px; font-weight:700; text-align:center; margin:8px 0"">支付宝支付</a>"
                service = Nothing
            Else '网银支付
                ' Concatenates the values the hidden fields below carry, where empty fields add
                ' nothing. If a field value changes, this string must change too, or the signature
                ' no longer covers the posted values.
                Dim c_order As String = YTGlobal.GetCache("VirSet")(17) & RechargeID & Amount & DateTime.Now.ToString("yyyyMMdd") & 0 & 1 & "http://" & YTGlobal.GetCache("webset")(6) & "/CncardNotify.aspx" & 1 & 0

                ' VirSet entry 18 is appended before hashing, so it travels only inside the
                ' signature and never as a field.
                Dim c_signstr As Object = YTGlobal.MD5(c_order & YTGlobal.GetCache("VirSet")(18), 32)
                ' User-supplied name, phone and email are HTML-encoded because they are placed
                ' inside attribute values.
                Recharge_url = "<input type=""hidden"" name=""c_mid"" value=""" & YTGlobal.GetCache("VirSet")(17) & """ />" & _
                    "<input type=""hidden"" name=""c_order"" value=""" & RechargeID & """ />" & _
                    "<input type=""hidden"" name=""c_name"" value=""" & Server.HtmlEncode(U_UserName) & """ />" & _
                    "<input type=""hidden"" name=""c_address"" value="""" />" & _
                    "<input type=""hidden"" name=""c_tel"" value=""" & Server.HtmlEncode(U_Tel) & """ />" & _
                    "<input type=""hidden"" name=""c_post"" value=""000000"" />" & _
                    "<input type=""hidden"" name=""c_email"" value=""" & Server.HtmlEncode(U_Email) & """ />" & _
                    "<input type=""hidden"" name=""c_orderamount"" value=""" & Amount & """ />" & _
                    "<input type=""hidden"" name=""c_ymd"" value=""" & DateTime.Now.ToString("yyyyMMdd") & """ />" & _
                    "<input type=""hidden"" name=""c_moneytype"" value=""0"" />" & _
                    "<input type=""hidden"" name=""c_retflag"" value=""1"" />" & _
                    "<input type=""hidden"" name=""c_paygate"" value="""" />" & _
                    "<input type=""hidden"" name=""c_returl"" value=""http://" & YTGlobal.GetCache("webset")(6) & "/CncardNotify.aspx"" />" & _
                    "<input type=""hidden"" name=""c_memo1"" value="""" />" & _
                    "<input type=""hidden"" name=""c_memo2"" value="""" />" & _
                    "<input type=""hidden"" name=""c_language"" value=""0"" />" & _
                    "<input type=""hidden"" name=""notifytype"" value=""1"" />" & _
                    "<input type=""hidden"" name=""c_signstr"" value=""" & c_signstr & """ /><input type=""submit"" name=""submit"" value=""点击 -&gt; 云网支付@网"" style=""color:#fff;display:block;width:160px; background:url(Images/but_new.gif); line-height:29px; border:1px #BB3E00 solid; font-size:14px; font-weight:700; text-align:center; margin:8px 0"" />"
            End If
        End If
    End Sub
End Class
