Imports System.ComponentModel
Imports System.Web
Imports System.Web.Mail
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Text
Imports System.Configuration

Partial Public Class _UserCenter_UserEdit
    Inherits Page


    ''以下代码为修改个人资料
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' CheckLogin is called first, with a script that sends the browser to the login page and
        ' passes this page back in its Page parameter.
        YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/UserEdit.aspx") & "'</script>")
        Dim UserID As Integer
        ' The session key is the configured CacheName followed by "_UserID". Strint turns the
        ' session value into the integer that every query below uses.
        UserID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        Dim rs As DataTable
        ' This loads the current user's whole row. The code reads Rows(0) without a check, so a
        ' matching row must exist.
        rs = DbHelper.ExecuteDataset("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & UserID).Tables()(0)
        ' These three flags lock fields. An email flag of 2, a mobile flag of 2 or a real-name
        ' flag of 3 makes the save path skip that field and makes the display path swap in the
        ' template's alternate block.
        Dim U_AuthEmail As Integer
        Dim U_AuthMobile As Integer
        Dim U_AuthRealName As Integer
        U_AuthEmail = CInt(rs.Rows(0).Item("U_AuthEmail"))
        U_AuthMobile = CInt(rs.Rows(0).Item("U_AuthMobile"))
        U_AuthRealName = CInt(rs.Rows(0).Item("U_AuthRealName"))
        Dim strTemp As String
        ' Only act=save, compared without regard to case, posts changes. Any other request skips
        ' this block and renders the form.
        If LCase(YTGlobal.ReplaceTitle(Request.QueryString("act"))) = "save" Then
            Dim Email, Answer As String
            Dim Tel, QQ, UserFace As String
            Dim PicUrl, bid, Filedata As String
            Dim PicUrlOld As String
            Dim strSqlEx As String
            Dim TempTitle As String
            Dim FaceTemp As String
            ' The stored values are copied out before rs is released. Later steps compare the
            ' submitted input against them and validate a field only when it has changed.
            Email = rs.Rows(0).Item("U_Email").ToString
            Tel = rs.Rows(0).Item("U_Tel").ToString
            QQ = rs.Rows(0).Item("U_QQ").ToString
            UserFace = rs.Rows(0).Item("U_UserFace").ToString
            bid = rs.Rows(0).Item("U_Pic_1").ToString
            Filedata = rs.Rows(0).Item("U_Pic_2").ToString
            ' U_RanNum becomes the first argument of every ExtractionPic call and the second
            ' argument of UpdateUp below.
            PicUrlOld = rs.Rows(0).Item("U_RanNum").ToString
            ' PicUrl builds a comma-separated list of the stored picture paths. The face, pic_1
            ' and pic_2 are appended later, and the whole list is passed to UpdateUp.
            PicUrl = rs.Rows(0).Item("U_IDPic").ToString & "," & rs.Rows(0).Item("U_ComBackgroundPic").ToString & "," & rs.Rows(0).Item("U_ComLogo").ToString & "," & YTGlobal.ExtractionPic(PicUrlOld, rs.Rows(0).Item("U_ComText").ToString)
            Answer = rs.Rows(0).Item("U_Answer").ToString
            Dim UserName As String
            UserName = rs.Rows(0).Item("U_UserName").ToString
            ' This branch always ends in Response.End. Because of that, the template code below,
            ' which reads rs again, is never reached after this disposal.
            rs.Dispose()
            rs = Nothing
            ' Err gathers every validation message so they can all be shown at once. strSql
            ' gathers pieces of the form ",column='value'", each with a leading comma that is
            ' removed before the UPDATE.
            Dim Err As New StringBuilder
            Dim strSql As New StringBuilder
            ' Setting index 1 controls the email field. "0" leaves it out, and "2", or userreg
            ' index 3 being "1", makes it required. A verified email (flag 2) is never rewritten.
            ' The SET piece is added before validation, but any error stops the request before the
            ' update.
            If GetCache("userset")(1) <> "0" And U_AuthEmail <> 2 Then
                TempTitle = LCase(YTGlobal.ReplaceTitle(Request.Form("Email")))
                strSql.Append(",U_Email='").Append(TempTitle).Append("'")
                If TempTitle <> "" Then
                    ' The format and uniqueness checks run only when the address differs from the
                    ' stored one. Otherwise the user's own row would count as the address already
                    ' being taken.
                    If TempTitle <> Email Then
                        If YTGlobal.ReTest(TempTitle, "email") = False Then
                            Err.AppendLine("Email不合法!<br />")
                        Else
                            Using drEmail As System.Data.Common.DbDataReader = DbHelper.ExecuteReader(CommandType.Text, "Select U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_Email='" & TempTitle & "'")
                                If drEmail.HasRows = True Then
                                    Err.AppendLine("Email已被占用!<br />")
                                End If
                            End Using
                        End If
                    End If
                Else
                    If GetCache("userset")(1) = "2" OrElse GetCache("userreg")(3) = "1" Then
                        Err.AppendLine("请填写Email!<br />")
                    End If
                End If
            End If
            ' The phone uses the same pattern with setting index 4 and is locked when the mobile
            ' flag is 2.
            If GetCache("userset")(4) <> "0" And U_AuthMobile <> 2 Then
                TempTitle = YTGlobal.ReplaceTitle(Request.Form("Tel"))
                strSql.Append(",U_Tel='").Append(TempTitle).Append("'")
                If TempTitle <> "" Then
                    If TempTitle <> Tel Then
                        If YTGlobal.ReTest(TempTitle, "tel") = False Then
                            Err.AppendLine("电话不合法!<br />")
                        End If
                    End If
                Else
                    If GetCache("userset")(4) = "2" Then
                        Err.AppendLine("请填写电话!<br />")
                    End If
                End If
            End If
            ' QQ uses the same pattern with setting index 7. It has no lock flag.
            If GetCache("userset")(7) <> "0" Then
                TempTitle = YTGlobal.ReplaceTitle(Request.Form("QQ"))
                strSql.Append(",U_QQ='").Append(TempTitle).Append("'")
                If TempTitle <> "" Then
                    If TempTitle <> QQ Then
                        If YTGlobal.ReTest(TempTitle, "qq") = False Then
                            Err.AppendLine("QQ不合法!<br />")
                        End If
                    End If
                Else
                    If GetCache("userset")(7) = "2" Then
                        Err.AppendLine("请填写QQ!<br />")
                    End If
                End If
            End If
            ' The face is editable only when index 10 is exactly "1". A value found in the
            ' UserFace table is kept as it is. Any other value is passed through ExtractionPic,
            ' and an empty result leaves the face unchanged.
            If GetCache("userset")(10) = "1" Then
                FaceTemp = LCase(YTGlobal.ReplaceTitle(Request.Form("UserFace")))
                If FaceTemp <> "" And FaceTemp <> UserFace Then
                    Using drFace As System.Data.Common.DbDataReader = DbHelper.ExecuteReader(CommandType.Text, "Select Top 1 F_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "UserFace] Where F_Pic='" & FaceTemp & "'")
                        If drFace.HasRows = False Then
                            FaceTemp = YTGlobal.ExtractionPic(PicUrlOld, FaceTemp)
                        End If
                    End Using
                    If FaceTemp <> "" Then
                        strSql.Append(",U_UserFace='").Append(FaceTemp).Append("'")
                        ' UserFace is updated here so that the later PicUrl append uses the new
                        ' face.
                        UserFace = FaceTemp
                    End If
                End If
            End If
            ' The real name uses index 13 and is locked when its flag is 3. A setting of "2" makes
            ' it required, and the field has no format check.
            If GetCache("userset")(13) <> "0" And U_AuthRealName <> 3 Then
                TempTitle = LCase(YTGlobal.ReplaceTitle(Request.Form("RealName")))
                strSql.Append(",U_RealName='").Append(TempTitle).Append("'")
                If TempTitle = "" And GetCache("userset")(13) = "2" Then
                    Err.AppendLine("请填写联系人!<br />")
                End If
            End If
            ' Any collected message stops the request through ShowErr and Response.End before
            ' anything is written.
            strTemp = Err.ToString
            If strTemp <> "" Then
                Err = Nothing
                YTGlobal.ShowErr(strTemp)
                Response.End()
            End If
            ' The question and answer are saved only when both are non-empty. A submitted answer
            ' equal to the stored value is kept unchanged, so posting the stored hash back does
            ' not hash it a second time. Any other answer is hashed with MD5(…, 16).
            If IsNothing(Request.Form("question")) = False Then
                strTemp = YTGlobal.ReplaceTitle(Request.Form("Answer"))
                If strTemp <> "" And YTGlobal.ReplaceTitle(Request.Form("question")) <> "" Then
                    If Answer <> strTemp Then
                        Answer = YTGlobal.MD5(strTemp, 16)
                    End If
                    strSql.Append(",U_Question='").Append(YTGlobal.ReplaceTitle(Request.Form("question"))).Append("',U_Answer='").Append(Answer).Append("'")
                End If
            End If
            If IsNothing(Request.Form("date_1")) = False Then
                strTemp = Request.Form("date_1")
                ' Input that is not a valid date is read as a day offset from today. For example,
                ' "30" becomes today plus 30 days.
                If IsDate(strTemp) = False Then
                    strTemp = DateAdd("d", YTGlobal.Strint(strTemp), Today)
                End If
                strSql.Append(",U_Date_1='").Append(strTemp).Append("'")
            End If
            If IsNothing(Request.Form("date_2")) = False Then
                strTemp = Request.Form("date_2")
                If IsDate(strTemp) = False Then
                    strTemp = DateAdd("d", YTGlobal.Strint(strTemp), Today)
                End If
                strSql.Append(",U_Date_2='").Append(strTemp).Append("'")
            End If
            ' The long string fields are cut to 500 characters. The text fields below use
            ' ReplaceText instead and are cut to 5000 characters.
            If IsNothing(Request.Form("Longstr_1")) = False Then
                strSql.Append(",U_Longstr_1='").Append(Left(YTGlobal.ReplaceTitle(Request.Form("Longstr_1")), 500)).Append("'")
            End If
            If IsNothing(Request.Form("Longstr_2")) = False Then
                strSql.Append(",U_Longstr_2='").Append(Left(YTGlobal.ReplaceTitle(Request.Form("Longstr_2")), 500)).Append("'")
            End If
            If IsNothing(Request.Form("text_1")) = False Then
                strSql.Append(",U_text_1='").Append(Left(YTGlobal.ReplaceText(Request.Form("text_1")), 5000)).Append("'")
            End If
            If IsNothing(Request.Form("text_2")) = False Then
                strSql.Append(",U_text_2='").Append(Left(YTGlobal.ReplaceText(Request.Form("text_2")), 5000)).Append("'")
            End If
            Dim i As Integer
            ' The custom fields int_1 to int_5 and str_1 to str_5 are written only when they are
            ' posted. The int values pass through Strint and are written without quotes.
            For i = 1 To 5
                If IsNothing(Request.Form("int_" & i)) = False Then
                    strSql.Append(",U_int_").Append(i).Append("=").Append(YTGlobal.Strint(Request.Form("int_" & i)))
                End If
                If IsNothing(Request.Form("str_" & i)) = False Then
                    strSql.Append(",U_str_").Append(i).Append("='").Append(YTGlobal.ReplaceTitle(Request.Form("str_" & i))).Append("'")
                End If
            Next i
            ' PicUrl order is: ID pic, background, logo, pictures extracted from ComText, face,
            ' then pic_1 and pic_2. If pic_1 is not posted, its stored value is appended. If it is
            ' posted but empty, or ExtractionPic gives "", nothing is appended for it.
            PicUrl = PicUrl & "," & UserFace
            If IsNothing(Request.Form("pic_1")) = False Then
                strTemp = Left(YTGlobal.ReplaceTitle(Request.Form("pic_1")), 500)
                If strTemp <> "" Then
                    strTemp = YTGlobal.ExtractionPic(PicUrlOld, strTemp)
                    If strTemp <> "" Then
                        PicUrl = PicUrl & "," & strTemp
                        strSql.Append(",U_pic_1='").Append(strTemp).Append("'")
                    End If
                End If
            Else
                PicUrl = PicUrl & "," & bid
            End If
            If IsNothing(Request.Form("pic_2")) = False Then
                strTemp = Left(YTGlobal.ReplaceTitle(Request.Form("pic_2")), 500)
                If strTemp <> "" Then
                    strTemp = YTGlobal.ExtractionPic(PicUrlOld, strTemp)
                    If strTemp <> "" Then
                        PicUrl = PicUrl & "," & strTemp
                        strSql.Append(",U_pic_2='").Append(strTemp).Append("'")
                    End If
                End If
            Else
                PicUrl = PicUrl & "," & Filedata
            End If
            If PicUrl <> "" Then
                YTGlobal.UpdateUp(PicUrl, PicUrlOld)
            End If
            If strSql.ToString <> "" Then
                ' Remove(0, 1) strips the first leading comma. For example,
                ' ",U_Tel='123',U_QQ='456'" becomes "U_Tel='123',U_QQ='456'".
                strTemp = strSql.Remove(0, 1).ToString
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set " & strTemp & " Where U_ID=" & UserID)
            End If
            strSql = Nothing
            ' The page reloads so the form shows the saved values. Response.End keeps the
            ' rendering code below from running.
            Response.Write("<script>alert('修改成功！');location='UserEdit.aspx';</script>")
            Response.End()
        End If
        Dim UET As New VelroLor.Comm.Template
        ' This is the display path. It loads the "useredit" template and stops with an error if
        ' the template is empty.
        strTemp = UET.LoadTemplate("useredit")
        If strTemp = "" Then
            rs.Dispose()
            rs = Nothing
            UET = Nothing
            YTGlobal.ShowErr("模板文件丢失！")
            Response.End()
        End If
        Dim k As Integer
        For k = 0 To rs.Columns.Count - 1
            ' Each column name, minus its first two characters and lowercased, names a
            ' placeholder. For example, U_Email fills {@email@} with that column's value.
            strTemp = Replace(strTemp, "{@" & LCase(Mid(rs.Columns(k).ColumnName, 3)) & "@}", rs.Rows(0).Item(k).ToString)
        Next k
        rs.Dispose()
        rs = Nothing
        Dim SplitStr() As String
        ' The template is split on "∮" and needs at least nine parts. Part 0 is the page with
        ' {@html(n)@} slots. Parts 1, 3, 5, 6 and 7 are field blocks, and parts 2, 4 and 8 are the
        ' locked versions of parts 1, 3 and 7.
        SplitStr = Split(strTemp, "∮")
        ' A setting of "0" blanks the block. A verified flag replaces the editable block with its
        ' locked alternative.
        If GetCache("userset")(1) = "0" Then
            SplitStr(1) = ""
        ElseIf U_AuthEmail = 2 Then
            SplitStr(1) = SplitStr(2)
        End If
        If GetCache("userset")(4) = "0" Then
            SplitStr(3) = ""
        ElseIf U_AuthMobile = 2 Then
            SplitStr(3) = SplitStr(4)
        End If
        If GetCache("userset")(7) = "0" Then
            SplitStr(5) = ""
        End If
        If GetCache("userset")(10) = "0" Then
            SplitStr(6) = ""
        End If
        If GetCache("userset")(13) = "0" Then
            SplitStr(7) = ""
        ElseIf U_AuthRealName = 3 Then
            SplitStr(7) = SplitStr(8)
        End If
        ' The chosen blocks go into part 0's slots. Parts 2, 4 and 8 appear only through the swaps
        ' above.
        SplitStr(0) = Replace(SplitStr(0), "{@html(1)@}", SplitStr(1))
        SplitStr(0) = Replace(SplitStr(0), "{@html(2)@}", SplitStr(3))
        SplitStr(0) = Replace(SplitStr(0), "{@html(3)@}", SplitStr(5))
        SplitStr(0) = Replace(SplitStr(0), "{@html(4)@}", SplitStr(6))
        SplitStr(0) = Replace(SplitStr(0), "{@html(5)@}", SplitStr(7))
        strTemp = SplitStr(0)
        SplitStr = Nothing

        ' ShowTemplate processes the filled page, and its result becomes the container's HTML.
        Container.InnerHtml = UET.ShowTemplate("", strTemp)
        UET = Nothing
    End Sub

End Class
