' Lets a logged-in user bind a mobile number by texting a one-time code and then confirming it.
' Page_Load branches on the query's act value. "send" checks the posted number, fills the message
' template from the setup row and the user's row, and sends it through SendSms; it stores the
' number and code only after the gateway accepts. "auth" compares the posted code with the stored
' one and sets U_AuthMobile to 2. With no act, one of four forms is rendered into YTForm, chosen
' by U_AuthMobile and t, and each form posts back with act set.
Imports System
Imports System.Data
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports VelroLor.Data
Imports VelroLor.Comm

Partial Public Class _UserCenter_UserAuthMobile
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim Act As String = LCase(ReplaceTitle(Request.QueryString("act")))
        Dim Code As String
        Dim AuthMobile As Integer
        Dim SmsContent As String
        Dim SmsID As String
        Dim SmsPass As String
        Dim Field As String
        Dim i As Integer
        Dim dt As DataTable
        ' The script handed to CheckLogin points at the login page and carries this page as the
        ' Page return target.
        CheckLogin("<script>location='" & System.Configuration.ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/UserAuthMobile.aspx") & "'</script>")
        ' The session key is the configured CacheName plus "_UserID". The integer result is
        ' concatenated straight into the SQL below.
        Dim UserID As Integer = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        ' t picks the form rendered at the end: 1 is the change-number form, 2 is the code-entry
        ' form.
        Dim t As Integer = Strint(Request.QueryString("t"))
        Dim UserSet As Array = GetCache("userset")
        ' Entry 16 of the cached user settings equal to "0" turns the feature off. Response.End
        ' stops the request there.
        If UserSet(16) = "0" Then
            ShowErr("手机认证未开启！")
            Response.End()
        End If
        ' The single setup row supplies the message template and the gateway account and password,
        ' which both actions need.
        dt = DbHelper.ExecuteDataset("Select Top 1 S_AuthMobileMessage,S_Smsid,S_SmsPass From [" & ConfigurationManager.AppSettings("TablePrefix") & "Setup]").Tables(0)
        SmsContent = dt.Rows(0)("S_AuthMobileMessage").ToString()
        SmsID = dt.Rows(0)("S_Smsid").ToString()
        SmsPass = dt.Rows(0)("S_SmsPass").ToString()
        dt.Dispose()
        dt = Nothing
        If SmsContent = "" Then
            ShowErr("验证短信丢失，请与管理员联系！")
            Response.End()
        End If
        If SmsID = "" OrElse SmsPass = "" Then
            ShowErr("短信帐号密码未设置，请与管理员联系！")
            Response.End()
        End If
        ' The whole user row is loaded once. It drives the checks below and also supplies every
        ' {@...@} placeholder in the message.
        dt = DbHelper.ExecuteDataset("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & UserID).Tables(0)
        If Act = "send" Then
            Dim RandomBytes(3) As Byte
            ' Four bytes come from the cryptographic generator.
            System.Security.Cryptography.RandomNumberGenerator.Create().GetBytes(RandomBytes)
            ' The code ranges from 0 to 899999. For example, a UInt32 of 1,234,567 Mod 900000
            ' gives 334567. No padding is added, so a value such as 42 stays two digits.
            Code = CStr(BitConverter.ToUInt32(RandomBytes, 0) Mod 900000UI)
            Dim IsTel As String = ReplaceTitle(Request.Form("tel"))
            ' Or evaluates both sides, so ReTest also runs on an empty number; the number is
            ' rejected either way.
            If ReTest(IsTel, "mobile") = False Or IsTel = "" Then
                dt.Dispose()
                dt = Nothing
                ShowErr("手机号码不合法!")
                Response.End()
            Else
                ' Any U_ID returned here belongs to another account already holding this number,
                ' so the request is refused.
                If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID<>" & UserID & " And U_Tel='" & Replace(IsTel, "'", "''") & "'")) > 0 Then
                    dt.Dispose()
                    dt = Nothing
                    ShowErr("手机号码已被占用!")
                    Response.End()
                ElseIf dt.Rows(0)("U_AuthMobile") <> 0 And dt.Rows(0)("U_Tel").ToString() = IsTel Then
                    dt.Dispose()
                    dt = Nothing
                    ShowErr("您未更改手机号码!")
                    Response.End()
                End If
            End If

            ' Changing the number while at state 2 drops the user to 1. The SQL fragment and the
            ' in-memory row are both updated, so the template sees the new state.
            If dt.Rows(0)("U_AuthMobile") = 2 Then
                Field = "U_AuthMobile=1,"
                dt.Rows(0)("U_AuthMobile") = 1
            End If
            ' The row is changed only in memory so the placeholders show the new number and code.
            ' The database is written only after a successful send.
            dt.Rows(0)("U_Tel") = IsTel
            dt.Rows(0)("U_Activation1") = Code
            For i = 0 To dt.Columns.Count - 1
                ' Each column name loses its first two characters and is lowercased. For example,
                ' U_Tel becomes "{@tel@}" and is replaced by the row's value.
                SmsContent = Replace(SmsContent, "{@" & LCase(Mid(dt.Columns(i).ColumnName, 3)) & "@}", dt.Rows(0)(i).ToString())
            Next
            dt.Dispose()
            dt = Nothing
            SmsContent = Replace(SmsContent, "{$rannum$}", Code)
            Dim tpl As Template = New Template
            SmsContent = tpl.ShowTemplate("", SmsContent)
            tpl = Nothing
            ' TelField is built before Field is overwritten with the gateway reply. It pairs with
            ' the @Tel parameter in the final UPDATE.
            Dim TelField As String = Field & "U_Tel=@Tel,"
            Field = SendSms(IsTel, SmsContent, SmsID, VelroLor.Comm.YTGlobal.MD5(SmsPass, 32))
            ' "100" is the gateway's success reply; clearing it lets the error check below pass.
            If Field = "100" Then Field = ""

            ' Known reply codes become readable messages. Any other non-empty reply, including
            ' exception text from SendSms, passes through unchanged and is shown as the error.
            Select Case Field
                Case "101"
                    Field = "验证失败!"
                Case "102"
                    Field = "短信帐户金额不足，请与管理员联系！"
                Case "103"
                    Field = "操作失败!"
                Case "104"
                    Field = "非法字符!"
                Case "105"
                    Field = "内容过多!"
                Case "106"
                    Field = "号码过多!"
                Case "107"
                    Field = "频率过快!"
                Case "108"
                    Field = "号码内容空!"
                Case "109"
                    Field = "账号冻结!"
                Case "110"
                    Field = "禁止频繁单条发送!"
                Case "111"
                    Field = "系统暂定发送!"
                Case "112"
                    Field = "号码不正确!"
                Case "120"
                    Field = "系统升级!"
            End Select
            ' Stopping here leaves the stored number and code untouched when sending fails.
            If Field <> "" Then
                ShowErr(Field)
                Response.End()
            End If
            ' Code holds only digits, so it is concatenated into the SQL, while the number goes in
            ' as a parameter. U_Activation1 is what "auth" later compares against.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set " & TelField & "U_Activation1=" & Code & " Where U_ID=" & UserID, New SqlClient.SqlParameter("@Tel", IsTel))
            ' Success redirects to t=2 so the user can enter the code.
            Response.Write("<script>alert('短信已发送，请注意查收！');location='" & PageLink("UserAuthMobile.aspx?t=2") & "';</script>")
            Response.End()
        ElseIf Act = "auth" Then
            Dim IssuedCode As String = dt.Rows(0)("U_Activation1").ToString()
            ' An empty stored code is refused, so an empty submission never matches a user who has
            ' not requested a code.
            If IssuedCode = "" OrElse IssuedCode <> ReplaceTitle(Request.Form("proot")) Then
                dt.Dispose()
                dt = Nothing
                ShowErr("验证码错误！")
                Response.End()
            Else
                ' The state is read before the UPDATE so the reward check below sees the previous
                ' value.
                AuthMobile = dt.Rows(0)("U_AuthMobile")
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_AuthMobile=2 Where U_ID=" & UserID)
            End If
            dt.Dispose()
            dt = Nothing
            ' The reward is paid only from state 0. A user who goes 2, then 1, then back to 2 is
            ' not rewarded again. The amount comes from entry 15 of VirSet, and an amount of zero
            ' or less skips the reward.
            If AuthMobile = 0 Then
                Dim VirSet As Array = GetCache("VirSet")
                If Strint(VirSet(15)) > 0 Then
                    VirtualConsume(0, Strint(GetCache("VirSet")(15)), CUInt(UserID), "手机认证奖励")
                End If
            End If
            Response.Write("<script>alert('手机认证通过！');location='" & PageLink("UserAuthMobile.aspx") & "';</script>")
            Response.End()
        End If
        ' Code now holds the stored number, which is used to prefill and display the forms.
        Code = dt.Rows(0)("U_Tel")
        AuthMobile = dt.Rows(0)("U_AuthMobile")
        dt.Dispose()
        dt = Nothing

        Dim sCode As New Text.StringBuilder
        ' Verified users and any request with t greater than 0 take this branch. t=1 and t=2 have
        ' their own forms, and any other value shows the verified status view. Everyone else gets
        ' the initial form.
        If AuthMobile = 2 Or t > 0 Then
            If t = 1 Then
                ' The form action is rewritten on submit so the post arrives with act=send.
                Me.YTForm.Attributes("onsubmit") = "this.action='UserAuthMobile.aspx?act=send';return true;"
                sCode.AppendLine("			    <table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#CCCCCC"">")
                sCode.AppendLine("                  <tr>")
                sCode.AppendLine("                    <td class=""nav_list_003"">新的手机：</td>")
                sCode.Append("                    <td class=""nav_list_004""><input name=""tel"" id=""tel"" type=""text"" value=""").Append(Code).AppendLine(""" /></td>")
                sCode.AppendLine("                  </tr>")
                sCode.AppendLine("                  <tr>")
                sCode.AppendLine("                    <td class=""nav_list_003"">&nbsp;</td>")
                sCode.AppendLine("                    <td class=""nav_list_004"">")
                sCode.AppendLine("						<input type=""submit"" name=""Submit1"" id=""Submit1"" value=""修改并发送验证码"" />")
                sCode.Append("                        <input name=""button"" type=""button"" value=""我已收到验证码"" onClick=""location='").Append(PageLink("UserAuthMobile.aspx?t=2")).AppendLine("';"" />")
                sCode.AppendLine("                    </td>")
                sCode.AppendLine("                  </tr>")
                sCode.AppendLine("                </table>")
                sCode.AppendLine("				<script language=""javascript"" type=""text/javascript"">")
                sCode.AppendLine("				<!--//")
                sCode.AppendLine("				$(function(){")
                ' The nov rule rejects a value equal to the current number, matching the server's
                ' refusal of an unchanged number.
                sCode.AppendLine("					jQuery.validator.addMethod(""nov"", function(value, element, param){ ")
                sCode.AppendLine("						return this.optional(element) || value!=$.trim(param);       ")
                sCode.AppendLine("					},""您未更改手机！"");")
                sCode.AppendLine("					$(""#" & YTForm.ClientID & """).validate({")
                ' The current number is embedded as the nov parameter. The remote rule asks the
                ' server whether the number is accepted.
                sCode.Append("						rules:{tel:{required:true,nov:'").Append(Code).AppendLine("',isMobile:true,remote:'../Ajax/CheckTel.aspx'}},")
                sCode.AppendLine("						messages:{tel:{required:""请填写您的手机号码!!"",remote:'此号码已被禁用！'}}")
                sCode.AppendLine("					});")
                sCode.AppendLine("				});")
                sCode.AppendLine("				//-->")
                sCode.AppendLine("				</script>")
            ElseIf t = 2 Then
                ' This form posts the entered code as proot with act=auth.
                Me.YTForm.Attributes("onsubmit") = "this.action='UserAuthMobile.aspx?act=auth';"
                sCode.AppendLine("			  	<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#CCCCCC"">")
                sCode.AppendLine("                  <tr>")
                sCode.AppendLine("                    <td class=""nav_list_003"">验证码：</td>")
                sCode.AppendLine("                    <td class=""nav_list_004""><input name=""proot"" id=""proot"" type=""text"" /></td>")
                sCode.AppendLine("                  </tr>")
                sCode.AppendLine("                  <tr>")
                sCode.AppendLine("                    <td class=""nav_list_003"">&nbsp;</td>")
                sCode.AppendLine("                    <td class=""nav_list_004""><input type=""submit"" name=""Submit1"" value=""确定"" /></td>")
                sCode.AppendLine("                  </tr>")
                sCode.AppendLine("                </table>")
                sCode.AppendLine("				<script language=""javascript"" type=""text/javascript"">")
                sCode.AppendLine("				<!--//")
                sCode.AppendLine("				$(function(){")
                sCode.AppendLine("					$(""#" & YTForm.ClientID & """).validate({")
                sCode.AppendLine("						rules:{proot:{required:true}},")
                sCode.AppendLine("						messages:{proot:{required:""请填写验证码!""}}")
                sCode.AppendLine("					});")
                sCode.AppendLine("				});")
                sCode.AppendLine("				//-->")
                sCode.AppendLine("				</script>")
            Else
                ' The status view offers a button leading to t=1 for changing the number.
                sCode.AppendLine("				  <table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#CCCCCC"">")
                sCode.AppendLine("					<tr>")
                sCode.AppendLine("					  <td class=""nav_list_003"">您的手机：</td>")
                sCode.Append("					  <td class=""nav_list_004"">").Append(Code).AppendLine("</td>")
                sCode.AppendLine("					</tr>")
                sCode.AppendLine("					<tr>")
                sCode.AppendLine("					  <td class=""nav_list_003"">状态：</td>")
                sCode.AppendLine("					  <td class=""nav_list_004""><img src=""Images/auth_mobile_y.gif"" alt=""已通过认证""/> <b style=""font-size:14px;color:#006600;"">已认证</b></td>")
                sCode.AppendLine("					</tr>")
                sCode.AppendLine("					<tr>")
                sCode.AppendLine("					  <td class=""nav_list_003"">&nbsp;</td>")
                sCode.Append("					  <td class=""nav_list_004""><input type=""button"" value=""更改手机号码"" onClick=""location='").Append(PageLink("UserAuthMobile.aspx?t=1")).AppendLine("';"" /></td>")
                sCode.AppendLine("					</tr>")
                sCode.AppendLine("				  </table>")
            End If
        Else
            ' The "received" button jumps to t=2 without sending, so a code sent earlier can still
            ' be entered.
            Me.YTForm.Attributes("onsubmit") = "this.action='UserAuthMobile.aspx?act=send';"
            sCode.AppendLine("			  <table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#CCCCCC"">")
            sCode.AppendLine("                <tr>")
            sCode.AppendLine("                  <td class=""nav_list_003"">您的手机：</td>")
            sCode.Append("                  <td class=""nav_list_004""><input name=""tel"" id=""tel"" type=""text"" value=""").Append(Code).AppendLine(""" /></td>")
            sCode.AppendLine("                </tr>")
            sCode.AppendLine("                <tr>")
            sCode.AppendLine("                  <td class=""nav_list_003"">状态：</td>")
            sCode.AppendLine("                  <td class=""nav_list_004""><img src=""Images/auth_mobile_n.gif"" alt=""未认证""/> 未认证</td>")
            sCode.AppendLine("                </tr>")
            sCode.AppendLine("                <tr>")
            sCode.AppendLine("                  <td class=""nav_list_003"">&nbsp;</td>")
            sCode.AppendLine("                  <td class=""nav_list_004"">")
            sCode.AppendLine("				  	<input type=""submit"" name=""Submit1"" value=""修改并发送验证码"" />")
            sCode.Append("                    <input name=""button"" type=""button"" value=""我已收到验证码"" onClick=""location='").Append(PageLink("UserAuthMobile.aspx?t=2")).AppendLine("';"" />")
            sCode.AppendLine("				  </td>")
            sCode.AppendLine("                </tr>")
            sCode.AppendLine("              </table>")
            sCode.AppendLine("				<script language=""javascript"" type=""text/javascript"">")
            sCode.AppendLine("				<!--//")
            sCode.AppendLine("				$(function(){")
            sCode.AppendLine("					$(""#" & YTForm.ClientID & """).validate({")
            sCode.AppendLine("						rules:{tel:{required:true,isMobile:true,remote:'/Ajax/CheckTel.aspx'}},")
            sCode.AppendLine("						messages:{tel:{required:""请填写您的手机号码!"",remote:'此号码已被禁用！'}}")
            sCode.AppendLine("					});")
            sCode.AppendLine("				});")
            sCode.AppendLine("				//-->")
            sCode.AppendLine("				</script>")
        End If
        ' The generated markup replaces everything inside YTForm.
        Me.YTForm.InnerHtml = sCode.ToString()
        sCode = Nothing
    End Sub


    ''' <summary>
    ''' Posts uid, pwd, mobile and content to the gateway as a GBK-encoded form body and returns the
    ''' reply text. Any exception while sending or reading instead returns the exception text, which
    ''' the caller treats as an error message.
    ''' </summary>
    Function SendSms(ByVal mobile As String, ByVal msg As String, ByVal SmsID As String, ByVal SmsPass As String) As String
        Dim strBuf As String = "uid=" & SmsID & "&pwd=" & SmsPass & "&mobile=" & mobile & "&content=" & msg
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("GBK")
        Dim data As Byte() = enc.GetBytes(strBuf.ToString())
        Dim webReq As System.Net.HttpWebRequest
        Dim webResp As System.Net.HttpWebResponse
        Dim re As String = ""
        Try
            ' The two-argument If uses the SmsGateway app setting when it exists and the built-in
            ' address otherwise.
            webReq = CType(WebRequest.Create(If(ConfigurationManager.AppSettings("SmsGateway"), "http://http.c123.com/tx/")), System.Net.HttpWebRequest)

            ' The timeout is 5000 ms, which limits how long GetRequestStream and GetResponse may
            ' block.
            webReq.Timeout = 5000
            webReq.Method = "POST"
            webReq.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength is the byte count of the GBK data, not the character count. Each
            ' Chinese character takes two bytes, so "你好" counts as 4.
            webReq.ContentLength = data.Length
            Dim newStream As System.IO.Stream = webReq.GetRequestStream()
            newStream.Write(data, 0, data.Length)
            newStream.Close()
        Catch ex As Exception
            SendSms = ex.ToString()
            Exit Function
        End Try
        Try
            webResp = CType(webReq.GetResponse(), System.Net.HttpWebResponse)
            ' The reply is read as ASCII, which is enough for the numeric status codes the caller
            ' expects.
            Dim sr As System.IO.StreamReader = New System.IO.StreamReader(webResp.GetResponseStream(), System.Text.Encoding.ASCII)
            re = sr.ReadToEnd()
            sr.Close()
            webResp.Close()
        Catch ex As Exception
            SendSms = ex.ToString()
            Exit Function
        End Try
        Return re

    End Function
End Class
