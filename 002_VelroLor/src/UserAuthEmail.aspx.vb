Imports VelroLor.Comm
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data.DbHelper
Imports System.Data
Imports System.Web.HttpContext
Imports System.Net.Mail
Imports System.Text
Imports System.Configuration.ConfigurationManager

Partial Class _UserCenter_UserAuthEmail
	Inherits System.Web.UI.Page

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

		' Lower-casing act lets "OK" and "ok" both select the send path.
		Dim strAct As String = LCase(ReplaceTitle(Request.QueryString("act")))

		Dim UserID As Integer = Strint(Request.QueryString("UserID"))
		Dim Para As String = ReplaceTitle(Request.QueryString("para"))
		Dim temp_authemail As Integer
		Dim all As DataTable
		Dim myemail As String
		' Both a positive UserID and a nonempty para are needed. Any other request falls through
		' to the login-checked path below, which uses the session's user.
		If UserID > 0 AndAlso Para<>"" Then
		' temp_authemail starts at 1 so the reward is skipped on the account-activation branch.
		' Only the else branch can load the stored 0 that pays it.
		temp_authemail = 1
		
		all = ExecuteDataset("Select U_Mark,U_AuthEmail,U_Activation,U_UserName From [" & AppSettings("TablePrefix") & "User] Where U_ID=" & UserID).Tables(0)
		If all.Rows.Count=0 Then
		all.Dispose()
		all=nothing
		ShowErr("参数错误！")
		Response.End()
		End If
		' The stored code must match para exactly. Both success branches clear U_Activation to an
		' empty string, so opening the same link a second time lands here as expired.
		If all.Rows(0)("U_Activation").ToString<>Para Then
		all.Dispose()
		all=nothing
		ShowErr("链接已失效！")
		Response.End()
		End If
		
		' A U_Mark of 0 sends the link to account activation. Otherwise the same kind of link
		' confirms the email address.
		If all.Rows(0)("U_Mark")=0 Then
			'激活账号
			ExecuteNonQuery("UpDate [" & AppSettings("TablePrefix") & "User] Set U_Mark=1,U_Activation='' Where U_ID=" & UserID)
			Response.Write("<script>alert('激活成功，请登录！');location='" & PageLink("/Login.aspx") & "';</script>")
		Else
			' The previous U_AuthEmail is kept before it becomes 2, so the reward fires only from
			' state 0. A user re-verifying after an email change (state 1, set in the send path)
			' gets no second reward.
			temp_authemail = all.Rows(0)("U_AuthEmail")
			ExecuteNonQuery("UpDate [" & AppSettings("TablePrefix") & "User] Set U_AuthEmail=2,U_Activation='' Where U_ID=" & UserID)
			Response.Write("<script>alert('认证成功,请返回认证页面刷新！');window.close();</script>")
		End If	
		all.Dispose()
		all=nothing
				
		' The reward amount is VirSet entry 14. For example, a stored state of 0 and an entry of
		' 10 call VirtualConsume with 10 for this UserID, while 0 or less pays nothing.
		If temp_authemail=0 And Strint(GetCache("VirSet")(14))>0 Then
			'赠送虚拟币
			VirtualConsume(0,Strint(GetCache("VirSet")(14)),UserID,"邮箱认证奖励")
		End If
        
		' Ending here stops the link path from reaching CheckLogin and the form rendering.
		Response.End()
		End If

		CheckLogin("<script>location='" & AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/UserAuthEmail.aspx") & "'</script>")


		' The query-string UserID is replaced by the session's, so everything below acts only on
		' the signed-in account.
		UserID = Strint(Session(AppSettings("CacheName") & "_UserID"))
        
		If GetCache("webset")(15)="0" OrElse GetCache("userset")(15)="0" Then ShowErr("邮箱认证未开启！"):Response.End()
		
		' This single read feeds both the send path and the render path. Each early exit disposes
		' it before ending the response.
		all = ExecuteDataset("Select U_Email,U_AuthEmail,U_UserName,U_Activation From [" & AppSettings("TablePrefix") & "User] Where U_ID=" & UserID).Tables(0)

		If strAct="ok" Then			
			Dim oUsername As String  = CStr(all.Rows(0)("U_UserName"))
			' The template comes from the first Setup row. An empty template stops before any
			' change to the user row is saved.
			Dim smail = ExecuteScalar(CommandType.Text, "Select Top 1 S_AuthEmailHtml From [" & AppSettings("TablePrefix") & "Setup]").ToString
			If smail="" Then
				all.Dispose()
				all=nothing
				ShowErr("验证邮件丢失，请与管理员联系！")
				Response.End()
			End If
			
			' The code's length equals the length of GetRanNum's result, but its characters come
			' from NewActivationCode's cryptographic digits.
			Para = NewActivationCode(Len(GetRanNum()))
			myemail = ReplaceTitle(Request.Form("Email"))
			
			If ReTest(myemail,"email")=false OrElse myemail="" Then
				all.Dispose()
				all=nothing
				ShowErr("Email不合法!")
				Response.End()
			Else
				' Any other account with this address blocks the change. Convert.ToInt32 turns a
				' missing row (Nothing) into 0, which lets the request pass.
				If Convert.ToInt32(ExecuteScalar(1, "Select U_ID From [" & AppSettings("TablePrefix") & "User] Where U_ID<>" & UserID & " And U_Email='" & Replace(myemail, "'", "''") & "'")) > 0 Then
					all.Dispose()
					all=nothing
					ShowErr("Email已被占用!")
					Response.End()
				ElseIf all.Rows(0)("U_AuthEmail")=2 AndAlso all.Rows(0)("U_Email")=myemail Then
					all.Dispose()
					all=nothing
					ShowErr("您未更改Email!")
					Response.End()
				End If				
			End If
			
			Dim sAuthEmail As String = ""
			' A verified user who changes the address drops to state 1, not 0. This keeps the
			' first-verification reward from paying again when the new link is confirmed.
			If all.Rows(0)("U_AuthEmail")=2 Then
				sAuthEmail = "U_AuthEmail=1,"
				' The in-memory row is updated alongside the database so the mail placeholders
				' show the values just saved.
				all.Rows(0)("U_AuthEmail") = 1
			End If
			all.Rows(0)("U_Email") = myemail
			all.Rows(0)("U_Activation") = Para
						
			'=============修改邮箱===============
			ExecuteNonQuery("UpDate [" & AppSettings("TablePrefix") & "User] Set " & sAuthEmail & "U_Email='" & Replace(myemail, "'", "''") & "',U_Activation='" & Para & "' Where U_ID=" & UserID)
			Dim i As Integer
			' Each column name from its third character on, lower-cased, becomes a placeholder.
			' For example, U_UserName fills {@username@} and U_Activation fills {@activation@}
			' with the new code.
			For i = 0 To all.Columns.Count - 1
				smail = Replace(smail,"{@" & LCase(Mid(all.Columns(i).ColumnName,3)) & "@}",all.Rows(0)(i).ToString)
			Next
			all.Dispose()
			all=nothing

			' The link's Para key is read back as "para" in the confirmation path; QueryString
			' lookups ignore case, so the two match.
			smail = Replace(smail,"{$url$}",PageLink("http://" & GetCache("webset")(6) & "/UserCenter/UserAuthEmail.aspx?UserID=" & UserID & "&Para=" & Para))

			Dim content As New Template
			smail = content.ShowTemplate("",smail)
			content = Nothing

			Dim sentmail As New MailMessage
			sentmail.To.Add(myemail)
			' GB2312 is applied to the sender's display name, the subject and the body alike.
			sentmail.From = New MailAddress(GetCache("webset")(11), GetCache("webset")(0), System.Text.Encoding.GetEncoding("GB2312"))
			sentmail.Subject = GetCache("webset")(0) & "-邮箱认证"
			sentmail.SubjectEncoding = System.Text.Encoding.GetEncoding("GB2312")
			sentmail.Body = smail
			sentmail.BodyEncoding = System.Text.Encoding.GetEncoding("GB2312")
			sentmail.IsBodyHtml = True
			sentmail.Priority = System.Net.Mail.MailPriority.High
			Dim smtp As SmtpClient = New SmtpClient
			smtp.Credentials = New System.Net.NetworkCredential(GetCache("webset")(17), GetCache("webset")(18))
			smtp.Port = Strint(GetCache("webset")(15))
			smtp.Host = GetCache("webset")(16)
			' The user row already holds the new address and code at this point, so a failed send
			' leaves them saved. Setting sentmail to Nothing in the Catch keeps the Finally from
			' disposing it twice.
			Try
				smtp.Send(sentmail)
			Catch ex As SmtpException
				sentmail.Dispose()
				sentmail = Nothing
				ShowErr(ex.Message)
				Response.End()
			Finally
				If sentmail IsNot Nothing Then sentmail.Dispose()
				smtp.Dispose()
			End Try
			sentmail = Nothing
			Response.Write("<script>alert('邮件已发送，请注意查收！');location='" & PageLink("Index.aspx") & "';</script>")
			Response.End()
		End If

		' State 2 shows the verified view with a hidden change form. Any other state shows the
		' send form.
		myemail = all.Rows(0)("U_Email")
		temp_authemail = all.Rows(0)("U_AuthEmail")
		all.Dispose()
		all=nothing
		
		Dim html As New StringBuilder
		If temp_authemail = 2 Then
			html.AppendLine("<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#CCCCCC"" id=""authemail"">")
			html.AppendLine("                <tr>")
			html.AppendLine("                  <td class=""nav_list_003"">您的邮箱：</td>")
			html.AppendLine("                  <td class=""nav_list_004"">")
			html.AppendLine(myemail)
			html.AppendLine("</td>")
			html.AppendLine("                </tr>")
			html.AppendLine("                <tr>")
			html.AppendLine("                  <td class=""nav_list_003"">状态：</td>")
			html.AppendLine("                  <td class=""nav_list_004""><img src=""Images/auth_email_y.gif"" alt=""已通过邮箱认证""/> <b style=""font-size:14px;color:#006600;"">已认证</b></td>")
			html.AppendLine("                </tr>")
			html.AppendLine("                <tr>")
			html.AppendLine("                  <td class=""nav_list_003"">&nbsp;</td>")
			' Switching between the two tables is done purely in the browser, with no post back.
			html.AppendLine("                  <td class=""nav_list_004""><input type=""button"" value=""更换邮箱验证"" onClick=""document.getElementById('authemail').style.display='none';document.getElementById('editemail').style.display='';"" /></td>")
			html.AppendLine("                </tr>")
			html.AppendLine("              </table>")
			html.AppendLine("			  <table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#CCCCCC"" id=""editemail"" style=""display:none"">")
			html.AppendLine("                <tr>")
			html.AppendLine("                  <td class=""nav_list_003"">您的邮箱：</td>")
			html.AppendLine("                  <td class=""nav_list_004"">")
			html.AppendLine(myemail)
			html.AppendLine("</td>")
			html.AppendLine("                </tr>")
			html.AppendLine("                <tr>")
			html.AppendLine("                  <td class=""nav_list_003"">新的邮箱：</td>")
			html.AppendLine("                  <td class=""nav_list_004""><input name=""email"" id=""email"" type=""text"" value=""" & myemail & """ /></td>")
			html.AppendLine("                </tr>")
			html.AppendLine("                <tr>")
			html.AppendLine("                  <td class=""nav_list_003"">&nbsp;</td>")
			' Both submit buttons point the form at ?act=ok so the post reaches the send path.
			html.AppendLine("                  <td class=""nav_list_004""><input name=""submit2"" type=""submit"" class=""inputtwo"" value=""修改并验证邮箱"" onclick=""$('#aspnetForm').attr('action','?act=ok');""/></td>")
			html.AppendLine("                </tr>")
			html.AppendLine("              </table>")
		Else
			html.AppendLine("			  <table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#CCCCCC"">")
			html.AppendLine("                <tr>")
			html.AppendLine("                  <td class=""nav_list_003"">您的邮箱：</td>")
			html.AppendLine("                  <td class=""nav_list_004""><input name=""email"" id=""email"" type=""text"" value=""" & myemail & """ /></td>")
			html.AppendLine("                </tr>")
			html.AppendLine("                <tr>")
			html.AppendLine("                  <td class=""nav_list_003"">状态：</td>")
			html.AppendLine("                  <td class=""nav_list_004""><img src=""Images/auth_email_n.gif"" alt=""未通过邮箱认证""/> 未认证</td>")
			html.AppendLine("                </tr>")
			html.AppendLine("                <tr>")
			html.AppendLine("                  <td class=""nav_list_003"">&nbsp;</td>")
			html.AppendLine("                  <td class=""nav_list_004""><input type=""submit"" name=""Submit1"" value=""发送验证邮件"" onclick=""$('#aspnetForm').attr('action','?act=ok');""/></td>")
			html.AppendLine("                </tr>")
			html.AppendLine("              </table>")
		End If
		html.AppendLine("			</form>")
		html.AppendLine("		</div>")
		html.AppendLine("		</label>")
		html.AppendLine("		</fieldset>")
		html.AppendLine("	</div>")
		html.AppendLine("</div>")
		
		html.AppendLine("<script language=""javascript"" type=""text/javascript"">")
		html.AppendLine("<!--//")
		html.AppendLine("$(function(){")
		If temp_authemail = 2 Then
			' The nov rule fails when the typed value equals the current address, matching the
			' server-side check for an unchanged email.
			html.AppendLine("	jQuery.validator.addMethod(""nov"", function(value, element, param){ ")
			html.AppendLine("		return this.optional(element) || value!=param;       ")
			html.AppendLine("	},""您未更改！"");")
			html.AppendLine("	$(""#" & YTForm.ClientID & """).validate({")
			html.AppendLine("		rules:{")
			' The remote check sends the current address as t and the typed address as email.
			' cache:false makes each check go to the server again.
			html.AppendLine("			email:{required:true,nov:'" & myemail & "',email:true,remote:{url:'../Ajax/CheckEmail.aspx',type:'get',dataType:'json',data:{t:'" & myemail & "','email':function(){return escape($('#email').val());}},cache:false}}")
			html.AppendLine("		},")
			html.AppendLine("		messages:{")
			html.AppendLine("			email:{required:""请填写您的常用邮箱!"",remote:""邮箱已被占用！""}")
			html.AppendLine("		}")
			html.AppendLine("	});")
		Else
			html.AppendLine("	$(""#" & YTForm.ClientID & """).validate({")
			html.AppendLine("		rules:{")
			html.AppendLine("			email:{required:true,email:true,remote:{url:'../Ajax/CheckEmail.aspx',type:'get',dataType:'json',data:{t:'" & myemail & "','email':function(){return escape($('#email').val());}},cache:false}}")
			html.AppendLine("		},")
			html.AppendLine("		messages:{")
			html.AppendLine("			email:{required:""请填写您的常用邮箱!"",remote:""邮箱已被占用！""}")
			html.AppendLine("		}")
			html.AppendLine("	});")
		End If
		html.AppendLine("});")
		html.AppendLine("//-->")
		html.AppendLine("</script>")

		' The generated markup includes the closing form and container tags and replaces the
		' form's whole inner HTML.
		YTForm.InnerHtml = html.ToString
		html = Nothing

	End Sub

	''' <summary>
	''' NewActivationCode returns exactly length decimal digits; a length of 0 or less returns an
	''' empty string. A new RNG is created per call and draws one byte at a time.
	''' </summary>
	Private Shared Function NewActivationCode(ByVal length As Integer) As String
		Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider
		Dim sb As New StringBuilder(Math.Max(length, 0))
		Dim b(0) As Byte
		While sb.Length < length
			rng.GetBytes(b)
			' Bytes 250 to 255 are dropped so each digit comes from exactly 25 byte values, which
			' keeps the digits uniform. For example, byte 137 gives 137 Mod 10 = 7, and ChrW(55)
			' is "7".
			If b(0) < 250 Then sb.Append(ChrW(48 + (b(0) Mod 10)))
		End While
		Return sb.ToString
	End Function
End Class
