Imports System.Text
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data

''' <summary>
''' Handles the POST from the registration form: it checks the site's registration settings,
''' validates every field and collects all problems into one message, inserts the user row, and then
''' either sends an activation email, logs the user in, or tells them to wait for approval.
''' </summary>
Public Class _UserCenter_UserRegSave
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim userid As Integer, rNum As Integer, errmsg As String, ip As String, updateSQL As String, feeSQL As String
        ' The "userreg" cache entry is read as an indexed list of string flags. Index 0 equal to
        ' "0" stops registration before any input is read, and Response.End ends the request
        ' there.
        If YTGlobal.GetCache("userreg")(0) = "0" Then
            YTGlobal.ShowErr("暂停注册！")
            Response.End()
        End If
        If YTGlobal.GetCache("userreg")(1) = "1" Then
            YTGlobal.CheckCode()
        End If
        If YTGlobal.GetCache("userreg")(2) = "1" Then
            YTGlobal.CheckVerify()
        End If
        Dim Question As String, Answer As String, UserName As String, UserPass As String, UserFace As String, RanNum As String, Email As String, Tel As String, Qq As String, RealName As String
        ip = Replace(YTGlobal.getIP(), "'", "''")
        ' A non-zero value at index 9 is a window in seconds. A row from the same IP whose
        ' U_RegDate falls inside that window blocks the request. Convert.ToInt32 turns the Nothing
        ' that ExecuteScalar returns for no match into 0, so "> 0" means a row was found.
        If YTGlobal.Strint(YTGlobal.GetCache("userreg")(9)) > 0 Then
            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where DateDiff(s,U_RegDate,GetDate())<" & YTGlobal.Strint(YTGlobal.GetCache("userreg")(9)) & " And U_LoginIP='" & ip & "'")) > 0 Then
                YTGlobal.ShowErr("同一IP " & YTGlobal.GetCache("userreg")(9) & " 秒内不能重复注册！")
                Response.End()
            End If
        End If
        Question = YTGlobal.ReplaceTitle(Request.Form("Question"))
        Answer = YTGlobal.ReplaceTitle(Request.Form("Answer"))
        UserName = YTGlobal.ReplaceTitle(Request.Form("UserName"))
        UserPass = YTGlobal.ReplaceTitle(Request.Form("UserPass"))
        RanNum = LCase(YTGlobal.ReplaceTitle(Request.Form("RanNum")))
        Email = LCase(YTGlobal.ReplaceTitle(Request.Form("Email")))
        Tel = YTGlobal.ReplaceTitle(Request.Form("Tel"))
        Qq = YTGlobal.ReplaceTitle(Request.Form("QQ"))
        UserFace = LCase(YTGlobal.ReplaceTitle(Request.Form("UserFace")))
        RealName = LCase(YTGlobal.ReplaceTitle(Request.Form("RealName")))
        errmsg = ""
        ' Length is counted in bytes of Encoding.Default, not in characters. On a double-byte code
        ' page, "张三ab" counts as 6, so with bounds 4 and 16 it passes. The bounds come from
        ' indexes 7 and 8.
        If System.Text.Encoding.Default.GetBytes(UserName).Length >= YTGlobal.Strint(YTGlobal.GetCache("userreg")(7)) AndAlso System.Text.Encoding.Default.GetBytes(UserName).Length <= YTGlobal.Strint(YTGlobal.GetCache("userreg")(8)) Then
            If YTGlobal.GetCache("userreg")(13) = "1" Then
                If Not YTGlobal.ReTest(UserName, "^[\u4e00-\u9fa5\w]+$") Then
                    errmsg = errmsg & "用户名只支持中英文、数字和下划线.<br />"
                End If
            Else
                If Not YTGlobal.ReTest(UserName, "^\w+$") Then
                    errmsg = errmsg & "用户名只支持英文、数字和下划线.<br />"
                End If
            End If
            If YTGlobal.GetCache("userreg")(14) = "0" And IsNumeric(UserName) Then
                errmsg = errmsg & "系统不接受全数字的用户名注册.<br />"
            End If
            ' The database is only queried for a duplicate name once the name has passed every
            ' format check.
            If errmsg = "" Then
                If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_UserName='" & UserName & "'")) > 0 Then
                    errmsg = errmsg & "用户名已被占用.<br />"
                End If
            End If
        Else
            errmsg = errmsg & "用户名请保持在" & YTGlobal.GetCache("userreg")(7) & "~" & YTGlobal.GetCache("userreg")(8) & "个字符之间(一个中文字等于两个字符).<br />"
        End If
        If UserPass = "" Then
            errmsg = errmsg & "密码不能为空.<br />"
        End If
        ' The random code must be 14 to 18 characters long, and its first eight characters must
        ' read as year (4), month (2) and day (2) to form a valid date. Any other prefix adds the
        ' same error as a bad length.
        If Len(RanNum) < 14 Or Len(RanNum) > 18 Then
            errmsg = errmsg & "随机码错误.<br />"
        Else
            If Not IsDate(Left(RanNum, 4) & "-" & Mid(RanNum, 5, 2) & "-" & Mid(RanNum, 7, 2)) Then
                errmsg = errmsg & "随机码错误.<br />"
            End If
        End If
        ' Email is handled at all only if one of these three flags is non-zero; otherwise it is
        ' blanked so nothing the user typed gets stored. It is mandatory when email activation
        ' (userreg 10) is on, when userset 0 is "2", or when userreg 3 is "1".
        If YTGlobal.GetCache("userset")(0) <> "0" OrElse YTGlobal.GetCache("userreg")(10) <> "0" OrElse YTGlobal.GetCache("userreg")(3) <> "0" Then
            If Email <> "" Then
                If Not YTGlobal.ReTest(Email, "email") Then
                    errmsg = errmsg & "Email不合法.<br />"
                Else
                    If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_Email='" & Email & "'")) > 0 Then
                        errmsg = errmsg & "Email已被占用.<br />"
                    End If
                End If
            Else
                If YTGlobal.GetCache("userreg")(10) = "1" OrElse YTGlobal.GetCache("userset")(0) = "2" OrElse YTGlobal.GetCache("userreg")(3) = "1" Then
                    errmsg = errmsg & "请填写Email.<br />"
                End If
            End If
        Else
            Email = ""
        End If
        ' Tel, QQ and contact name share a three-state setting. "0" discards the field, "1" makes
        ' it optional but format-checked when filled, and "2" makes it required. The contact name
        ' gets no format check.
        If YTGlobal.GetCache("userset")(3) <> "0" Then
            If Tel <> "" Then
                If Not YTGlobal.ReTest(Tel, "tel") Then
                    errmsg = errmsg & "电话不合法.<br />"
                End If
            Else
                If YTGlobal.GetCache("userset")(3) = "2" Then
                    errmsg = errmsg & "请填写电话.<br />"
                End If
            End If
        Else
            Tel = ""
        End If
        If YTGlobal.GetCache("userset")(6) <> "0" Then
            If Qq <> "" Then
                If Not YTGlobal.ReTest(Qq, "qq") Then
                    errmsg = errmsg & "QQ不合法.<br />"
                End If
            Else
                If YTGlobal.GetCache("userset")(6) = "2" Then
                    errmsg = errmsg & "请填写QQ.<br />"
                End If
            End If
        Else
            Qq = ""
        End If
        If YTGlobal.GetCache("userset")(12) <> "0" Then
            If RealName = "" And YTGlobal.GetCache("userset")(12) = "2" Then
                errmsg = errmsg & "请填写联系人.<br />"
            End If
        Else
            RealName = ""
        End If

        If Question = "" OrElse Answer = "" Then
            errmsg = errmsg & "请填写密码提示问题和答案.<br />"
        End If
        ' Every check above only appends to errmsg, so the user sees all problems at once, and
        ' nothing is written to the database unless the list is empty.
        If errmsg <> "" Then
            YTGlobal.ShowErr(errmsg)
            Response.End()
        End If
        ''防止相同文件注册
        If UserFace <> "" Then
            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Top 1 F_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "UserFace] Where F_Pic='" & UserFace & "'")) = 0 Then
                UserFace = YTGlobal.ExtractionPic(RanNum, UserFace)
            End If
        End If
        If UserFace = "" Then
            ' The default face is the first UserFace row by F_OrderID then F_ID. Convert.ToString
            ' of Nothing gives an empty string if the table has no rows.
            UserFace = Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select Top 1 F_Pic From [" & ConfigurationManager.AppSettings("TablePrefix") & "UserFace] Order By F_OrderID,F_ID"))
        End If
        ' The value stored as U_Mark is 0 when email activation is on and webset 15 is not "0".
        ' Otherwise it is userreg 12, the same flag that later triggers auto-login.
        If YTGlobal.GetCache("userreg")(10) = "1" And YTGlobal.GetCache("webset")(15) <> "0" Then
            rNum = 0
        Else
            rNum = YTGlobal.Strint(YTGlobal.GetCache("userreg")(12))
        End If
        Dim userNameSQL As New System.Text.StringBuilder(), userValueSQL As New System.Text.StringBuilder()
        ' This random value is stored as U_Activation and also placed in the activation link as
        ' Para. The same variable must reach both places unchanged.
        updateSQL = YTGlobal.GetRanNum()
        userNameSQL.Append("Insert Into [").Append(ConfigurationManager.AppSettings("TablePrefix")).Append("User] (U_UserName,U_UserPass,U_Email,U_Tel,U_QQ,U_RealName,U_Mark,U_RanNum,U_Activation,U_LoginIP,U_UserFace,U_Question,U_Answer")
        userValueSQL.Append(" Values ('").Append(UserName).Append("','").Append(YTGlobal.MD5(UserPass, 16)).Append("','").Append(Email).Append("','").Append(Tel).Append("','").Append(Qq).Append("','").Append(RealName).Append("',").Append(rNum).Append(",'").Append(RanNum).Append("','").Append(updateSQL).Append("','").Append(ip).Append("','").Append(UserFace).Append("','").Append(Question).Append("','").Append(YTGlobal.MD5(Answer, 16)).Append("'")
        feeSQL = Request.Form("date_1")
        ' A value that parses as a date is stored as given. Any other value is taken as a day
        ' offset from today through Strint, so "30" becomes today plus 30 days. Both dates are
        ' always inserted.
        If IsDate(feeSQL) Then feeSQL = CStr(CDate(feeSQL)) Else feeSQL = DateAdd("d", YTGlobal.Strint(feeSQL), Today)
        userNameSQL.Append(",U_Date_1")
        userValueSQL.Append(",'").Append(feeSQL).Append("'")
        feeSQL = Request.Form("date_2")
        If IsDate(feeSQL) Then feeSQL = CStr(CDate(feeSQL)) Else feeSQL = DateAdd("d", YTGlobal.Strint(feeSQL), Today)
        userNameSQL.Append(",U_Date_2")
        userValueSQL.Append(",'").Append(feeSQL).Append("'")
        ' Optional columns are added only when they have a value, and each column name is appended
        ' together with its value, so the two builders stay aligned. Omitted columns keep their
        ' database defaults.
        feeSQL = Left(YTGlobal.ReplaceTitle(Request.Form("Longstr_1")), 500)
        If feeSQL <> "" Then
            userNameSQL.Append(",U_Longstr_1")
            userValueSQL.Append(",'").Append(feeSQL).Append("'")
        End If
        feeSQL = Left(YTGlobal.ReplaceTitle(Request.Form("Longstr_2")), 500)
        If feeSQL <> "" Then
            userNameSQL.Append(",U_Longstr_2")
            userValueSQL.Append(",'").Append(feeSQL).Append("'")
        End If
        feeSQL = Left(YTGlobal.ReplaceText(Request.Form("text_1")), 5000)
        If feeSQL <> "" Then
            userNameSQL.Append(",U_text_1")
            userValueSQL.Append(",'").Append(feeSQL).Append("'")
        End If
        feeSQL = Left(YTGlobal.ReplaceText(Request.Form("text_2")), 5000)
        If feeSQL <> "" Then
            userNameSQL.Append(",U_text_2")
            userValueSQL.Append(",'").Append(feeSQL).Append("'")
        End If
        ' The int_1 to int_5 and str_1 to str_5 fields are included only when the integer is
        ' non-zero or the trimmed string is non-empty. The strings are cut to 50 characters.
        For i As Integer = 1 To 5
            feeSQL = YTGlobal.Strint(Request.Form("int_" & CStr(i)))
            If feeSQL <> 0 Then
                userNameSQL.Append(",U_int_").Append(i)
                userValueSQL.Append(",").Append(feeSQL)
            End If
            feeSQL = Left(YTGlobal.ReplaceTitle(Request.Form("str_" & CStr(i))), 50)
            If feeSQL <> "" Then
                userNameSQL.Append(",U_str_").Append(i)
                userValueSQL.Append(",'").Append(feeSQL).Append("'")
            End If
        Next
        ''以下判断图片注册
        Dim picMsg As String
        ' picMsg gathers the face plus each extracted extra picture as a comma-separated list for
        ' UpdateUp. If the face is empty, the list starts with a comma, for example ",a.jpg".
        picMsg = UserFace
        feeSQL = Left(YTGlobal.ReplaceTitle(Request.Form("pic_1")), 500)
        If feeSQL <> "" Then
            feeSQL = YTGlobal.ExtractionPic(RanNum, feeSQL)
            If feeSQL <> "" Then
                picMsg = picMsg & "," & feeSQL
                userNameSQL.Append(",U_pic_1")
                userValueSQL.Append(",'").Append(feeSQL).Append("'")
            End If
        End If
        feeSQL = Left(YTGlobal.ReplaceTitle(Request.Form("pic_2")), 500)
        If feeSQL <> "" Then
            feeSQL = YTGlobal.ExtractionPic(RanNum, feeSQL)
            If feeSQL <> "" Then
                picMsg = picMsg & "," & feeSQL
                userNameSQL.Append(",U_pic_2")
                userValueSQL.Append(",'").Append(feeSQL).Append("'")
            End If
        End If
        ''检查注册图片
        If picMsg <> "" Then YTGlobal.UpdateUp(picMsg, RanNum)
        ' The new row's ID is expected in userid after this call. The registration bonus and the
        ' activation link and lookup below all depend on it.
        DbHelper.ExecuteNonQuery(userid, userNameSQL.ToString() & ")" & userValueSQL.ToString() & ")")
        userNameSQL = Nothing : userValueSQL = Nothing
        ' A positive VirSet 3 is credited to the new user through VirtualConsume.
        If YTGlobal.Strint(YTGlobal.GetCache("VirSet")(3)) > 0 Then
            YTGlobal.VirtualConsume(0, YTGlobal.Strint(YTGlobal.GetCache("VirSet")(3)), userid, "注册赠送")
        End If
        If YTGlobal.GetCache("userreg")(10) = "1" Then '需要邮件激活
            Dim duser As VelroLor.Comm.Template, duserDT As DataTable
            duser = New Template
            feeSQL = duser.LoadTemplate("userreg")
            If feeSQL = "" Then
                duser = Nothing
                YTGlobal.ShowErr("邮件发送模板文件丢失!")
                Response.End()
            End If
            ' The "userreg" template is split on "∮" and the fifth segment is the activation body,
            ' so the template must contain at least four separators.
            feeSQL = Split(feeSQL, "∮")(4)
            If feeSQL = "" Then
                duser = Nothing
                YTGlobal.ShowErr("激活邮件模板丢失!")
                Response.End()
            End If
            '生成邮件内容
            duserDT = DbHelper.ExecuteDataset("Select Top 1 * From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & userid).Tables(0)
            feeSQL = Replace(feeSQL, "{$url$}", YTGlobal.PageLink("http://" & YTGlobal.GetCache("webset")(6) & "/UserCenter/UserAuthEmail.aspx?UserID=" & userid & "&Para=" & updateSQL))
            For i As Integer = 0 To duserDT.Columns.Count - 1
                ' Placeholders are named after the column without its first two characters, in
                ' lower case. U_UserName fills {@username@}, and U_Email fills {@email@}.
                feeSQL = Replace(feeSQL, "{@" & LCase(Mid(duserDT.Columns(i).ColumnName, 3)) & "@}", duserDT.Rows(0)(i).ToString())
            Next
            duserDT.Dispose()
            '得到发送页面内容
            feeSQL = duser.ShowTemplate("", feeSQL)
            duser = Nothing
            '发送邮件
            Dim emailMSG As System.Net.Mail.MailMessage, sc As System.Net.Mail.SmtpClient
            emailMSG = New System.Net.Mail.MailMessage
            emailMSG.To.Add(Email)
            ' Sender address, display name, SMTP login, host and port all come from the "webset"
            ' cache list. Subject and body are encoded as GB2312.
            emailMSG.From = New System.Net.Mail.MailAddress(YTGlobal.GetCache("webset")(11), YTGlobal.GetCache("webset")(0), System.Text.Encoding.GetEncoding("GB2312"))
            emailMSG.Subject = YTGlobal.GetCache("webset")(0) & "-帐号激活"
            emailMSG.SubjectEncoding = System.Text.Encoding.GetEncoding("GB2312")
            emailMSG.Body = feeSQL
            emailMSG.BodyEncoding = System.Text.Encoding.GetEncoding("GB2312")
            emailMSG.IsBodyHtml = True
            emailMSG.Priority = System.Net.Mail.MailPriority.High
            sc = New System.Net.Mail.SmtpClient
            sc.Credentials = New System.Net.NetworkCredential(YTGlobal.GetCache("webset")(17), YTGlobal.GetCache("webset")(18))
            sc.Port = YTGlobal.Strint(YTGlobal.GetCache("webset")(15))
            sc.Host = YTGlobal.GetCache("webset")(16)
            ' Only SmtpException is caught, and its message is shown. The account already exists
            ' at this point, so the success alert is written even when sending fails.
            Try
                sc.Send(emailMSG)
            Catch exp As System.Net.Mail.SmtpException
                errmsg = exp.Message
            End Try
            emailMSG = Nothing
            If errmsg <> "" Then YTGlobal.ShowErr(errmsg)
            Response.Write("<script type=""text/javascript"">alert('恭喜您，注册成功，请查收邮件激活帐号！');location='/login.aspx';</script>")
        Else
            ' With auto-login on, the raw password from the form is passed to UserLogin along with
            ' the script to run after a successful login. Otherwise the user is sent to the login
            ' page pending approval.
            If YTGlobal.GetCache("userreg")(12) = "1" Then '需要自动登录
                VelroLor.Comm.User.UserLogin(UserName, UserPass, "alert('恭喜您，注册成功！');location='" & YTGlobal.PageLink("Index.aspx") & "';", False)
            Else
                Response.Write("<script type=""text/javascript"">alert('恭喜您，注册成功，请等待管理员审核！');location='/login.aspx';</script>")
            End If
        End If
    End Sub
End Class
