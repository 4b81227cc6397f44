Imports System.Data
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class Admin_UserEdit
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Record ID taken from the query string. It scopes both the read and the update, so a save
    ''' always targets the row that was loaded.
    ''' </summary>
    Dim ThisID As Integer
    ''' <summary>
    ''' SqlStr collects the SET fragments, each starting with a comma. ErrStr collects validation
    ''' messages, each ending in the two literal characters \n.
    ''' </summary>
    Dim SqlStr,ErrStr As String
    ''' <summary>
    ''' Handles two modes. With act=save it validates the posted form, updates the user row and ends
    ''' the response. Otherwise it fills the edit template with the stored row and writes it out.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Mark As Integer = 0
        Dim PowerStr As String = ",0,"
        ' Mark and PowerStr go in as arguments. Mark is later reused as scratch space for parsed
        ' form integers.
        Admin.CheckLogin(Mark, PowerStr)
        ' Without permission "4" the page writes a refusal message and stops.
        If Not Admin.CheckPermissions("4") Then
            Response.Write("您无权编辑会员！")
            Response.End()
        End If
        ThisID=YTGlobal.Strint(Request.QueryString("ID"))
        If LCase(Request.QueryString("act"))="save" Then
            ' The filter U_ID>1 And U_Mark<2 also appears in the UPDATE and the display query. A
            ' row outside it can be neither loaded nor changed here, and the save stops with an
            ' error message.
            Dim rs As DataTable=DbHelper.ExecuteDataset("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID>1 And U_Mark<2 And U_ID=" & ThisID).Tables(0)
            If rs.Rows.Count=0 Then
                rs.Dispose()
                rs=Nothing
                Response.Write("参数错误！")
                Response.End()
            End If
            ' Stored values are copied out before the table is disposed. They are compared with
            ' the posted values to detect changes, and the picture references feed the cleanup
            ' list.
            Dim email As String=rs.Rows(0)("U_Email").ToString(),tel As String=rs.Rows(0)("U_Tel").ToString(),QQ As String=rs.Rows(0)("U_QQ").ToString()
            Dim userface As String=rs.Rows(0)("U_UserFace").ToString(),RanNum As String=rs.Rows(0)("U_RanNum").ToString()
            Dim UserPic As String=rs.Rows(0)("U_Pic_1").ToString(),UserPic_2 As String=rs.Rows(0)("U_Pic_2").ToString()
            ' Comma-joined list of every picture the user currently references, including those
            ' extracted from U_ComText. New and kept pictures are appended later, and the list is
            ' passed with RanNum to UpdateUp.
            Dim ComTextPic As String=rs.Rows(0)("U_ComLicensePic").ToString()&","&rs.Rows(0)("U_IDPic").ToString()&","&rs.Rows(0)("U_ComBackgroundPic").ToString()&","&rs.Rows(0)("U_ComLogo").ToString()&","&YTGlobal.ExtractionPic(RanNum,rs.Rows(0)("U_ComText").ToString())
            Dim idpic As String=rs.Rows(0)("U_IDPic").ToString()
            Dim authrealname As String=rs.Rows(0)("U_authrealname").ToString(),authemail As String=rs.Rows(0)("U_authemail").ToString(),authmobile As String=rs.Rows(0)("U_authmobile").ToString()
            Dim Answer As String=rs.Rows(0)("U_Answer").ToString()
            Dim Name As String=rs.Rows(0)("U_UserName").ToString()
            Dim UserMark As Integer=CInt(rs.Rows(0)("U_Mark").ToString())
            rs.Dispose()
            rs=Nothing
            Dim sTmp As String=YTGlobal.ReplaceTitle(Request.Form("UserPass"))
            ' A blank password leaves the stored hash untouched. A non-blank one is stored as
            ' MD5(...,16).
            If sTmp<>"" Then SqlStr=",U_UserPass='" & YTGlobal.MD5(sTmp,16)&"'"
            ' userset index 2 controls email: "0" skips the field entirely. Otherwise the column
            ' is always written, even when empty.
            If YTGlobal.GetCache("userset")(2)<>"0" Then
                sTmp=LCase(YTGlobal.ReplaceTitle(Request.Form("Email")))
                SqlStr=SqlStr & ",U_Email='"&sTmp & "'"
                If sTmp<>"" Then
                    ' Checks run only when the email changed, so an unchanged address is not
                    ' rejected as taken by its own row.
                    If sTmp<>email Then
                        If Not YTGlobal.ReTest(sTmp,"email") Then
                            ErrStr = "Email不合法!\n"
                        Else
                            ' Any row already holding the address makes the scalar non-zero and
                            ' adds the "taken" message.
                            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_Email='" & sTmp & "'")) > 0 Then ErrStr = "Email已被占用!\n"
                        End If
                    End If
                Else
                    ' An empty email is an error when userset(2) is "2" or userreg(3) is "1".
                    If YTGlobal.GetCache("userset")(2)="2" Or YTGlobal.GetCache("userreg")(3)="1" Then ErrStr = "请填写Email!\n"
                End If
            End If
            ' Same pattern as email, for phone at userset index 5: "0" skips, "2" makes the field
            ' required, and the format is checked only on change.
            If YTGlobal.GetCache("userset")(5)<>"0" Then
                sTmp=YTGlobal.ReplaceTitle(Request.Form("Tel"))
                SqlStr=SqlStr & ",U_Tel='"&sTmp & "'"
                If sTmp<>"" Then
                    If sTmp<>tel Then
                        If YTGlobal.ReTest(sTmp,"tel")=False Then  ErrStr =ErrStr & "电话不合法!\n"
                    End If
                Else
                    If YTGlobal.GetCache("userset")(5)="2" Then ErrStr = ErrStr & "请填写电话!\n"
                End If
            End If
            ' Same pattern for QQ at userset index 8.
            If YTGlobal.GetCache("userset")(8)<>"0" Then
                sTmp=YTGlobal.ReplaceTitle(Request.Form("QQ"))
                SqlStr=SqlStr & ",U_QQ='"&sTmp & "'"
                If sTmp<>"" Then
                    If sTmp<>QQ Then
                        If YTGlobal.ReTest(sTmp,"qq")=False Then  ErrStr =ErrStr & "QQ不合法!\n"
                    End If
                Else
                    If YTGlobal.GetCache("userset")(8)="2" Then ErrStr = ErrStr & "请填写QQ!\n"
                End If
            End If
            ' The avatar is handled only when userset(11) is exactly "1".
            If YTGlobal.GetCache("userset")(11)="1" Then
                sTmp=LCase(YTGlobal.ReplaceTitle(Request.Form("UserFace")))
                If sTmp<>"" Then
                    If sTmp <> userface Then
                        ' A value not found in the UserFace table is treated as an uploaded file
                        ' and passed through ExtractionPic with RanNum. If the result is empty,
                        ' the column stays unchanged.
                        If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select F_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "UserFace] Where F_Pic='" & sTmp & "'")) = 0 Then
                            sTmp = YTGlobal.ExtractionPic(RanNum, sTmp)
                        End If
                        If sTmp<>"" Then
                            SqlStr=SqlStr & ",U_UserFace='" & sTmp & "'"
                            userface = sTmp
                        End If
                    End If
                End If
            End If
            ' Contact name at userset index 14 is lowercased before storing. It is required only
            ' when the setting is "2".
            If YTGlobal.GetCache("userset")(14)<>"0" Then
				sTmp=LCase(YTGlobal.ReplaceTitle(Request.Form("RealName")))
                SqlStr=SqlStr & ",U_RealName='"&sTmp &"'"
                If sTmp="" Then
                    If YTGlobal.GetCache("userset")(14)="2" Then
                        ErrStr = ErrStr & "请填写联系人!\n"
                    End If
                End If
            End If
            ' The trailing \n is dropped and the rest become list separators. For example,
            ' "A\nB\n" becomes "A\nB", then "A</li><li>B".
            If ErrStr <> "" Then YTGlobal.ShowErr(Replace(Left(ErrStr, Len(ErrStr) - 2), "\n", "</li><li>"))
            ' Question and answer are written only when both are non-blank. An answer equal to the
            ' stored hash is kept as-is. Any other answer is hashed, so resubmitting the stored
            ' hash does not hash it twice.
            If Not IsNothing(Request.Form("question")) Then
                sTmp=YTGlobal.ReplaceTitle(Request.Form("Answer"))
                If sTmp<>"" AndAlso YTGlobal.ReplaceTitle(Request.Form("question"))<>"" Then
                    If Answer<>sTmp Then  Answer=YTGlobal.MD5(sTmp,16)
                    SqlStr=SqlStr & ",U_Question='"&YTGlobal.ReplaceTitle(Request.Form("question"))&"',U_Answer='"&Answer & "'"
                End If
            End If
            ' Only a changed mark of 0 or 1 is written. Other values are ignored.
            If Not IsNothing(Request.Form("mark")) Then
                Mark=YTGlobal.Strint(Request.Form("mark"))
                sTmp=Mark.ToString()
                If UserMark.ToString()<>sTmp Then
                    If sTmp="0" OrElse sTmp="1" Then SqlStr=SqlStr & ",U_Mark="&sTmp
                End If
            End If
            If Not IsNothing(Request.Form("authemail")) Then
                Mark=YTGlobal.Strint(Request.Form("authemail"))
                sTmp=Mark.ToString()
                ' The reward of VirSet(14) is granted only when email auth goes from 0 to 2 and
                ' the amount is positive. The posted value is written either way.
                If authemail=0 AndAlso sTmp="2" Then
                    If YTGlobal.Strint(YTGlobal.GetCache("VirSet")(14))>0 Then YTGlobal.VirtualConsume(0,YTGlobal.Strint(YTGlobal.GetCache("VirSet")(14)),ThisID,"邮箱认证奖励")
                End If
                SqlStr=SqlStr & ",U_AuthEmail="&sTmp
            End If
            If Not IsNothing(Request.Form("authmobile")) Then
                Mark=YTGlobal.Strint(Request.Form("authmobile"))
                sTmp=Mark.ToString()
                ' Same transition rule for mobile auth, with the amount from VirSet(15).
                If authmobile=0 AndAlso sTmp="2" Then
                    If YTGlobal.Strint(YTGlobal.GetCache("VirSet")(15))>0 Then YTGlobal.VirtualConsume(0,YTGlobal.Strint(YTGlobal.GetCache("VirSet")(15)),ThisID,"手机认证奖励")
                End If
                SqlStr=SqlStr & ",U_AuthMobile="&sTmp
            End If
            If Not IsNothing(Request.Form("authrealname")) Then
                Mark=YTGlobal.Strint(Request.Form("authrealname"))
                sTmp=Mark.ToString()
                ' A previous real-name level of 0 or 1 moving to 3 grants VirSet(16). Here there
                ' is no check that the amount is positive.
                If authrealname=0 OrElse authrealname=1 Then
                    If sTmp="3" Then
                        YTGlobal.VirtualConsume(0,YTGlobal.Strint(YTGlobal.GetCache("VirSet")(16)),ThisID,"实名认证奖励")
                    End If
                End If
                SqlStr=SqlStr & ",U_AuthRealName="&sTmp
            End If
            If Not IsNothing(Request.Form("date_1")) Then
                sTmp=Request.Form("date_1")
                ' A value that is not a date is read as a day offset from today. For example, "30"
                ' stores today plus 30 days. A real date is stored as typed.
                If Not IsDate(sTmp) Then
                    SqlStr=SqlStr & ",U_Date_1='"&DateAdd("d",YTGlobal.Strint(sTmp),Today) & "'"
                Else
                    SqlStr=SqlStr & ",U_Date_1='"&sTmp & "'"
                End If
            End If
            ' Same handling as date_1.
            If Not IsNothing(Request.Form("date_2")) Then
                sTmp=Request.Form("date_2")
                If Not IsDate(sTmp) Then
                    SqlStr=SqlStr & ",U_Date_2='" & DateAdd("d",YTGlobal.Strint(sTmp),Today) & "'"
                Else
                    SqlStr=SqlStr & ",U_Date_2='" & sTmp & "'"
                End If
            End If

            ' Short text fields are truncated to 500 characters. text_1 and text_2 go through
            ' ReplaceText and are capped at 5000.
            If Not IsNothing(Request.Form("longstr_1")) Then SqlStr=SqlStr & ",U_Longstr_1='" & Left(YTGlobal.ReplaceTitle(Request.Form("longstr_1")),500) & "'"
            If Not IsNothing(Request.Form("longstr_2")) Then SqlStr=SqlStr & ",U_Longstr_2='" & Left(YTGlobal.ReplaceTitle(Request.Form("longstr_2")),500) & "'"
            If Not IsNothing(Request.Form("text_1")) Then SqlStr=SqlStr & ",U_text_1='" & Left(YTGlobal.ReplaceText(Request.Form("text_1")),5000) & "'"
            If Not IsNothing(Request.Form("text_2")) Then SqlStr=SqlStr & ",U_text_2='" & Left(YTGlobal.ReplaceText(Request.Form("text_2")),5000) & "'"
            ' Generic fields int_1..int_5 and str_1..str_5 are written only when posted. The int
            ' fields are parsed with Strint.
            For I As Integer=1 To 5
                If Not isnothing(Request.Form("int_"&I)) Then
                    SqlStr=SqlStr & ",U_int_"&I & "="&YTGlobal.Strint(Request.Form("int_"&I))
                End If
                If Not isnothing(Request.Form("str_"&I)) Then
                    SqlStr=SqlStr & ",U_str_"&I & "='"&YTGlobal.ReplaceTitle(Request.Form("str_"&I))&"'"
                End If
            Next
            ' Adds the avatar, new or unchanged, to the picture list.
            ComTextPic=ComTextPic & ","&userface
            ' The ID picture is kept only when the posted real-name level is above zero. Otherwise
            ' U_idpic is cleared.
            If YTGlobal.Strint(Request.Form("authrealname"))>0 Then
                If Not IsNothing(Request.Form("idpic")) Then
                    sTmp=YTGlobal.ReplaceTitle(Request.Form("idpic"))
                    If sTmp<>"" Then
                        sTmp=YTGlobal.ExtractionPic(RanNum,sTmp)
                        If sTmp<>"" Then
                            ComTextPic=ComTextPic & ","&sTmp
                            SqlStr=SqlStr & ",U_idpic='"&sTmp & "'"
                        End If
                    End If
                Else
                    ' With no idpic field posted, the stored picture stays in the list.
                    ComTextPic=ComTextPic & ","&idpic
                End If
            Else
                SqlStr=SqlStr & ",U_idpic=''"
            End If
            ' A posted pic_1 is capped at 500 characters and extracted. An empty result leaves the
            ' column alone. With no field posted, the stored picture is kept in the list.
            If Not IsNothing(Request.Form("pic_1")) Then
                sTmp=Left(YTGlobal.ReplaceTitle(Request.Form("pic_1")),500)
                If sTmp<>"" Then
                    sTmp=YTGlobal.ExtractionPic(RanNum,sTmp)
                    If sTmp<>"" Then
                        ComTextPic=ComTextPic & ","&sTmp
                        SqlStr=SqlStr & ",U_pic_1='"&sTmp & "'"
                    End If
                End If
            Else
                ComTextPic=ComTextPic & ","&UserPic
            End If
            ' Same handling as pic_1, for pic_2.
            If Not IsNothing(Request.Form("pic_2")) Then
                sTmp=Left(YTGlobal.ReplaceTitle(Request.Form("pic_2")),500)
                If sTmp<>"" Then
                    sTmp=YTGlobal.ExtractionPic(RanNum,sTmp)
                    If sTmp<>"" Then
                        ComTextPic=ComTextPic & ","&sTmp
                        SqlStr=SqlStr & ",U_pic_2='"&sTmp & "'"
                    End If
                End If
            Else
                ComTextPic=ComTextPic & ","&UserPic_2
            End If
            If ComTextPic<>"" Then  YTGlobal.UpdateUp(ComTextPic,RanNum)
            ' Mid(SqlStr, 2) drops the leading comma. For example, ",U_Tel='1'" becomes
            ' "U_Tel='1'".
            If SqlStr<>"" Then  DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set " & Mid(SqlStr, 2) & " Where U_ID>1 And U_Mark<2 And U_ID=" & ThisID)
            ' Confirms with an alert and redirects to the user list.
            Response.Write("<script>alert('修改成功！');location='Admin_UserList.aspx';</script>")
            Response.End()
        End If
        Dim temp As New VelroLor.Comm.Template
        Dim Template As String=temp.LoadTemplate("admin_useredit")
        ' An empty template shows the missing-template error.
        If Template="" Then VelroLor.Comm.YTGlobal.ShowErr("模板文件丢失！")
        Dim rs1 As DataTable=DbHelper.ExecuteDataset("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID>1 And U_Mark<2 And U_ID=" & ThisID).Tables(0)
        If rs1.Rows.Count=0 Then
            rs1.Dispose()
            rs1=Nothing
            temp =Nothing
            Response.Write("参数错误！")
            Response.End()
        End If
        ' Each column name loses its first two characters and is lowercased to form a placeholder.
        ' For example, U_Email fills {@email@}.
        For Each dCol As Object In rs1.Columns
            Template=Template.Replace("{@" & LCase(Mid(dCol.ToString(), 3)) & "@}",rs1.Rows(0)(dCol.ToString()).ToString())
        Next
        rs1.Dispose()
        rs1=Nothing
        ' The template must split on ∮ into at least six segments. Segment 0 is the page; segments
        ' 1 to 5 are the email, phone, QQ, avatar and contact blocks.
        Dim arrTemp() As String=Split(Template,"∮")
        ' A block whose userset index is "0" is blanked, matching the fields the save path skips.
        If YTGlobal.GetCache("userset")(2)="0" Then arrTemp(1)=""
        If YTGlobal.GetCache("userset")(5)="0" Then arrTemp(2)=""
        If YTGlobal.GetCache("userset")(8)="0" Then arrTemp(3)=""
        If YTGlobal.GetCache("userset")(11)="0" Then arrTemp(4)=""
        If YTGlobal.GetCache("userset")(14)="0" Then arrTemp(5)=""
        ' Each block, filled or blank, is placed into its {@html(n)@} slot in the main segment.
        arrTemp(0)=Replace(arrTemp(0),"{@html(1)@}",arrTemp(1))
        arrTemp(0)=Replace(arrTemp(0),"{@html(2)@}",arrTemp(2))
        arrTemp(0)=Replace(arrTemp(0),"{@html(3)@}",arrTemp(3))
        arrTemp(0)=Replace(arrTemp(0),"{@html(4)@}",arrTemp(4))
        arrTemp(0)=Replace(arrTemp(0),"{@html(5)@}",arrTemp(5))
        Template=arrTemp(0)
        arrTemp=Nothing
        ' The shared head is written before the filled page body.
        Response.Write(YTGlobal.Head(temp,"","",""))
        Response.Write(temp.ShowTemplate("",Template))
        temp=Nothing
    End Sub
End Class
