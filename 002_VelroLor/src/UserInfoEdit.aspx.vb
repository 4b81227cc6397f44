Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text.RegularExpressions

''' <summary>
''' Code-behind for editing one info record owned by the logged-in user. With act=save it builds and
''' runs an UPDATE from the posted fields; otherwise it renders the "UserInfoEdit" template filled
''' with the record.
''' </summary>
Public Class _UserCenter_UserInfoEdit
    Inherits System.Web.UI.Page
#Region ""
    Protected WithEvents Container As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Raw I_Optional value of the loaded record, a comma-separated flag list. Below, position 0
    ''' selects editor (UBB) text handling, 1 the color field, 2 the preview picture and 3 the
    ''' picture field.
    ''' </summary>
    Public Optionalstr As String
#End Region

    ''' <summary>
    ''' Filled only on the display path with ,-joined 'name':'value' pairs for every loaded column,
    ''' so it stays unset when a save ends the response.
    ''' </summary>
    Public InfoData As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        Dim ID As Integer = Comm.YTGlobal.Strint(Request.QueryString("ID"))
        ' The record ID is put into the return link, so after logging in the user comes back to
        ' the same record.
        Comm.YTGlobal.CheckLogin("<script>location='" & System.Configuration.ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & Comm.YTGlobal.PageLink("UserCenter/UserInfoEdit.aspx?ID=" & ID) & "'</script>")
        Dim UserID As Integer = Comm.YTGlobal.Strint(Session(System.Configuration.ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        Dim Dt As DataTable
        Dim Optional1arr() As String
        Dim PicNum As Integer = 0
        ' Reused twice: the save path collects SET clauses here, each starting with a comma, and
        ' the display path collects InfoData pairs. Both strip the leading comma at the end.
        Dim Sqlstr As New System.Text.StringBuilder
        Dim ErrStr As String
        Dim TmpStr As String
        Dim Flag As String
        Dim Arr() As String

        ' Mid from position 2 with length Len-2 drops the outer commas of the column list, and
        ' Replace turns each remaining comma into ",I_". With the leading "Select I_" this gives
        ' "Select I_userid,I_id,I_cityid,...". Filtering on both I_ID and I_UserID returns a row
        ' only when the record belongs to the session user.
        Dt = Data.DbHelper.ExecuteDataset("Select I_" & Replace(Mid(",userid,id,cityid,citypath,categoryid,categorypath,title,startdate,stopdate,text,pic,pics,previewpic,mark,top,bidding,biddingstopdate,color,optional,rannum,realname,email,qq,tel,ip,popularity,adddate,int_1,int_2,int_3,int_4,int_5,int_6,int_7,int_8,int_9,int_10,int_11,int_12,int_13,int_14,int_15,str_1,str_2,str_3,str_4,str_5,str_6,str_7,str_8,str_9,str_10,str_11,str_12,str_13,str_14,str_15,numeric_1,numeric_2,numeric_3,numeric_4,numeric_5,longstr_1,longstr_2,pic_1,text_1,text_2,date_1,date_2,", 2, Len(",userid,id,cityid,citypath,categoryid,categorypath,title,startdate,stopdate,text,pic,pics,previewpic,mark,top,bidding,biddingstopdate,color,optional,rannum,realname,email,qq,tel,ip,popularity,adddate,int_1,int_2,int_3,int_4,int_5,int_6,int_7,int_8,int_9,int_10,int_11,int_12,int_13,int_14,int_15,str_1,str_2,str_3,str_4,str_5,str_6,str_7,str_8,str_9,str_10,str_11,str_12,str_13,str_14,str_15,numeric_1,numeric_2,numeric_3,numeric_4,numeric_5,longstr_1,longstr_2,pic_1,text_1,text_2,date_1,date_2,") - 2), ",", ",I_", 1) & " From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_ID=" & ID & " And I_UserID=" & UserID).Tables(0)
        ' No row means the ID is wrong or the record is someone else's, so the error is shown and
        ' the response ends.
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Comm.YTGlobal.ShowErr("参数错误！")
            Response.End()
        End If
        Optionalstr = Dt.Rows(0)("I_Optional")
        ' The code below reads indexes 0 to 3 of this array, so the stored I_Optional needs at
        ' least four entries.
        Optional1arr = Split(Dt.Rows(0)("I_Optional"), ",")

        ' The save branch ends with Response.End on both the error and the success path, so the
        ' template rendering after it runs only when act is not "save".
        If LCase(Comm.YTGlobal.ReplaceTitle(Request.QueryString("act"))) = "save" Then

            Dim CityID, CityParentID, CityRootID As Integer
            Dim CityPath, CityName As String

            ' Each field is applied only when it was posted at all, so fields missing from the
            ' form keep their stored values, while a posted empty string is still processed.
            If Not IsNothing(Request.Form("CID")) Then
                CityPath = ""
                CityName = ""
                '修改栏目
                CityID = Comm.YTGlobal.Strint(Request.Form("CID"))
                Comm.YTGlobal.CheckCID(CityID, CityPath, CityParentID, CityName, CityRootID)

                ' CityID and CityPath are written only when CityID is still above zero after
                ' CheckCID.
                If CityID > 0 Then
                    Sqlstr.Append(",I_CityID=").Append(CityID).Append(",I_CityPath='").Append(CityPath).Append("'")
                End If
            End If


            ' Validation messages accumulate here and are shown together, so one submit reports
            ' every failed field at once.
            ErrStr = ""


            If Not IsNothing(Request.Form("Title")) Then
                TmpStr = Comm.YTGlobal.ReplaceTitle(Request.Form("Title"))
                If TmpStr = "" Then
                    ErrStr = ErrStr + "标题不能为空。<br />"
                Else
                    Sqlstr.Append(",I_Title='").Append(TmpStr).Append("'")
                End If
            End If

            If Not IsNothing(Request.Form("Text")) Then
                TmpStr = Request.Form("Text")

                ' With flag 0 set to "1", UBB markup is converted to HTML; otherwise ReplaceText
                ' is applied.
                If Optional1arr(0) = "1" Then
                    TmpStr = Comm.Ubb.ubb2html(TmpStr)
                Else
                    TmpStr = Comm.YTGlobal.ReplaceText(TmpStr)
                End If

                If TmpStr = "" Then
                    ErrStr = ErrStr + "内容不能为空。<br />"
                Else
                    ' The new text is stored in the loaded row so that the image count and the
                    ' I_Pic extraction further down see the edited content.
                    Dt.Rows(0)("I_Text") = TmpStr
                    ' Single quotes are doubled so the text stays inside the SQL string literal.
                    Sqlstr.Append(",I_Text='").Append(Replace(TmpStr, "'", "''")).Append("'")
                End If
            End If

            If Not IsNothing(Request.Form("RealName")) Then
                Sqlstr.Append(",I_RealName='").Append(Comm.YTGlobal.ReplaceTitle(Request.Form("RealName"))).Append("'")
            End If

            If Not IsNothing(Request.Form("Email")) Then
                TmpStr = Comm.YTGlobal.ReplaceTitle(Request.Form("Email"))
                ' An empty Email is accepted and saved as empty; a non-empty one must pass the
                ' "email" test.
                If TmpStr <> "" And Not Comm.YTGlobal.ReTest(TmpStr, "email") Then
                    ErrStr = ErrStr + "Email不合法。<br />"
                Else
                    Sqlstr.Append(",I_Email='").Append(TmpStr).Append("'")
                End If
            End If

            If Not IsNothing(Request.Form("QQ")) Then
                TmpStr = Comm.YTGlobal.ReplaceTitle(Request.Form("QQ"))
                If TmpStr <> "" And Not Comm.YTGlobal.ReTest(TmpStr, "qq") Then
                    ErrStr = ErrStr + "QQ不合法。<br />"
                Else
                    Sqlstr.Append(",I_QQ='").Append(TmpStr).Append("'")
                End If
            End If

            If Not IsNothing(Request.Form("Tel")) Then
                TmpStr = Comm.YTGlobal.ReplaceTitle(Request.Form("Tel"))
                If TmpStr <> "" And Not Comm.YTGlobal.ReTest(TmpStr, "tel") Then
                    ErrStr = ErrStr + "电话号码不合法。<br />"
                Else
                    Flag = "1"
                    ' Entry 51 of the cached webset holds blocked fragments, one per line. If any
                    ' non-empty line occurs inside the number, the phone is rejected. For example,
                    ' a line "1380" and Tel "13800001111" set Flag to "0" and stop the loop at the
                    ' first match.
                    If TmpStr <> "" And Comm.YTGlobal.GetCache("webset")(51) <> "" Then
                        Arr = Split(Comm.YTGlobal.GetCache("webset")(51), vbCrLf)
                        For N As Integer = 0 To UBound(Arr)
                            If Arr(N) <> "" Then
                                If InStr(TmpStr, Arr(N)) > 0 Then
                                    Flag = "0"
                                    ErrStr = ErrStr + "电话号码已被禁用。<br />"
                                    Exit For
                                End If
                            End If
                        Next
                        Arr = Nothing
                    End If

                    If Flag = "1" Then
                        Sqlstr.Append(",I_Tel='").Append(TmpStr).Append("'")
                    End If
                End If
            End If

            ' Any error stops the request here, before the flag-dependent fields and the picture
            ' handling run.
            If ErrStr <> "" Then
                Dt.Dispose()
                Comm.YTGlobal.ShowErr(ErrStr)
                Response.End()
            End If

            If Not IsNothing(Request.Form("Color")) And Optional1arr(1) = "1" Then
                Sqlstr.Append(",I_Color='").Append(Comm.YTGlobal.ReplaceTitle(Request.Form("Color"))).Append("'")
            End If

            If Not IsNothing(Request.Form("StopDate")) Then
                '到期时间
                TmpStr = Request.Form("StopDate")
                ' StopDate is either a date or a day count. "30" is not a date, so it becomes
                ' Today plus Strint("30") = 30 days, while a real date string is stored as parsed.
                ' date_1 and date_2 below follow the same rule.
                If Not IsDate(TmpStr) Then
                    Sqlstr.Append(",I_StopDate='").Append(DateAdd("d", Comm.YTGlobal.Strint(TmpStr), Today)).Append("'")
                Else
                    Sqlstr.Append(",I_StopDate='").Append(CDate(TmpStr)).Append("'")
                End If
            End If

            ' The preview picture goes through ExtractionPic with the record's I_RanNum. The
            ' result is also kept in the row for the picture count and UpdateUp.
            If Optional1arr(2) = "1" And Not IsNothing(Request.Form("PreviewPic")) Then
                '设置缩图
                TmpStr = Comm.YTGlobal.ExtractionPic(Dt.Rows(0)("I_RanNum"), Comm.YTGlobal.ReplaceTitle(Request.Form("PreviewPic")))
                Dt.Rows(0)("I_PreviewPic") = TmpStr
                Sqlstr.Append(",I_PreviewPic='").Append(TmpStr).Append("'")
            End If

            ' When flag 3 is on, editor mode (flag 0 "1") derives I_Pic from the just-updated
            ' I_Text; otherwise I_Pic comes from the posted Pic field.
            If Optional1arr(3) = "1" Then
                '图片属性
                If Optional1arr(0) = "1" Then
                    TmpStr = Comm.YTGlobal.ExtractionPic(Dt.Rows(0)("I_RanNum"), Dt.Rows(0)("i_text"))
                    Sqlstr.Append(",I_Pic='").Append(TmpStr).Append("'")
                    Dt.Rows(0)("I_Pic") = TmpStr
                ElseIf Not IsNothing(Request.Form("Pic")) Then
                    TmpStr = Comm.YTGlobal.ExtractionPic(Dt.Rows(0)("I_RanNum"), Comm.YTGlobal.ReplaceTitle(Request.Form("Pic")))
                    Sqlstr.Append(",I_Pic='").Append(TmpStr).Append("'")
                    Dt.Rows(0)("I_Pic") = TmpStr
                End If
            End If


            ' Numeric values are written with two decimals and no grouping, so a posted "7"
            ' becomes 7.00. Any non-numeric value is written as 0.
            For N As Integer = 1 To 5
                If Not IsNothing(Request.Form("numeric_" & CStr(N))) Then
                    If IsNumeric(Request.Form("numeric_" & CStr(N))) Then
                        Sqlstr.Append(",I_numeric_").Append(N).Append("=").Append(FormatNumber(Request.Form("numeric_" & CStr(N)), 2, vbTrue, vbFalse, vbFalse))
                    Else
                        Sqlstr.Append(",I_numeric_").Append(N).Append("=").Append(0)
                    End If
                End If
            Next
            If Not IsNothing(Request.Form("date_1")) Then
                If IsDate(Request.Form("date_1")) Then
                    Sqlstr.Append(",i_date_1='").Append(CDate(Request.Form("date_1"))).Append("'")
                Else
                    Sqlstr.Append(",i_date_1='").Append(DateAdd("d", Comm.YTGlobal.Strint(Request.Form("date_1")), Today)).Append("'")
                End If
            End If
            If Not IsNothing(Request.Form("date_2")) Then
                If IsDate(Request.Form("date_2")) Then
                    Sqlstr.Append(",i_date_2='").Append(CDate(Request.Form("date_2"))).Append("'")
                Else
                    Sqlstr.Append(",i_date_2='").Append(DateAdd("d", Comm.YTGlobal.Strint(Request.Form("date_2")), Today)).Append("'")
                End If
            End If
            ' Free-text extras are cut to fixed lengths: Longstr to 500 characters, text to 5000
            ' with quotes doubled, and str to 50. The int fields go through Strint.
            If Not IsNothing(Request.Form("Longstr_1")) Then
                Sqlstr.Append(",I_Longstr_1='").Append(Left(Comm.YTGlobal.ReplaceTitle(Request.Form("Longstr_1")), 500)).Append("'")
            End If
            If Not IsNothing(Request.Form("Longstr_2")) Then
                Sqlstr.Append(",I_Longstr_2='").Append(Left(Comm.YTGlobal.ReplaceTitle(Request.Form("Longstr_2")), 500)).Append("'")
            End If

            If Not IsNothing(Request.Form("text_1")) Then
                Sqlstr.Append(",I_text_1='").Append(Replace(Left(Comm.YTGlobal.ReplaceText(Request.Form("text_1")), 5000), "'", "''")).Append("'")
            End If
            If Not IsNothing(Request.Form("text_2")) Then
                Sqlstr.Append(",I_text_2='").Append(Replace(Left(Comm.YTGlobal.ReplaceText(Request.Form("text_2")), 5000), "'", "''")).Append("'")
            End If

            'int,str类型
            For N As Integer = 1 To 15
                If Not IsNothing(Request.Form("int_" & CStr(N))) Then
                    Sqlstr.Append(",I_int_").Append(N).Append("=").Append(Comm.YTGlobal.Strint(Request.Form("int_" & CStr(N))))
                End If
                If Not IsNothing(Request.Form("str_" & CStr(N))) Then
                    Sqlstr.Append(",I_str_").Append(N).Append("='").Append(Left(Comm.YTGlobal.ReplaceTitle(Request.Form("str_" & CStr(N))), 50)).Append("'")
                End If
            Next

            ' pic_1 is cut to 500 characters before extraction, and the result is kept in the row
            ' for the count and UpdateUp.
            If Not IsNothing(Request.Form("pic_1")) Then '上传图片
                TmpStr = Comm.YTGlobal.ExtractionPic(Dt.Rows(0)("I_RanNum"), Left(Comm.YTGlobal.ReplaceTitle(Request.Form("pic_1")), 500))
                Sqlstr.Append(",I_pic_1='").Append(TmpStr).Append("'")
                Dt.Rows(0)("I_pic_1") = TmpStr
            End If


            ' The picture count is 1 for a preview picture, plus either the number of "<img" tags
            ' in the text (editor mode) or the comma-separated entries in I_Pic, plus the entries
            ' in a non-empty I_pic_1. For example, a preview picture with I_Pic "a.jpg,b.jpg" and
            ' an empty pic_1 gives 1 + 2 = 3.
            If Dt.Rows(0)("I_PreviewPic").ToString <> "" Then PicNum = 1
            If Optional1arr(0) = "1" Then '编辑器
                PicNum = PicNum + Regex.Matches(Dt.Rows(0)("I_Text").ToString, "<img", RegexOptions.IgnoreCase).Count
            Else
                PicNum = PicNum + UBound(Split(Dt.Rows(0)("I_Pic").ToString, ",")) + 1    '索引图片
            End If
            If Dt.Rows(0)("I_pic_1").ToString <> "" Then '附加_附加图片
                PicNum = PicNum + UBound(Split(Dt.Rows(0)("I_pic_1").ToString, ",")) + 1
            End If

            Sqlstr.Append(",I_Pics=").Append(PicNum)

            ' All three picture fields are passed comma-joined together with the record's
            ' I_RanNum.
            Comm.YTGlobal.UpdateUp(Dt.Rows(0)("I_PreviewPic").ToString & "," & Dt.Rows(0)("I_Pic").ToString & "," & Dt.Rows(0)("I_pic_1").ToString, Dt.Rows(0)("I_RanNum"))

            Dt.Dispose()
            Optional1arr = Nothing

            ' I_Pics is always appended, so the builder is never empty here and the leading comma
            ' can be removed. Only I_ID filters the UPDATE; ownership was already checked by the
            ' SELECT.
            Sqlstr.Remove(0, 1)
            TmpStr = Sqlstr.ToString()
            Sqlstr = Nothing
            Data.DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Info] Set " & TmpStr & " Where I_ID=" & ID)

            Response.Write("<script>alert('修改成功！');location='" & Comm.YTGlobal.PageLink("UserInfo.aspx") & "';</script>")
            Response.End()
        End If


        Dim CIDPath, CIDName As String
        Dim TID, TPID, TRootID As Integer
        CIDPath = ""
        CIDName = ""
        ' The display path takes the category from the record's I_CategoryID. CheckTID supplies
        ' its path, parent, name and root, which are handed to the template.
        TID = CInt(Dt.Rows(0)("I_CategoryID"))
        Comm.YTGlobal.CheckTID(TID, CIDPath, TPID, CIDName, TRootID)

        Dim TF As New Comm.Template

        With TF
            .TID = TID
            .TPath = CIDPath
            .TPID = TPID
            .TName = CIDName
            .TRootID = TRootID
        End With
        TmpStr = TF.LoadTemplate("UserInfoEdit")
        If TmpStr = "" Then
            Dt.Dispose()
            TF = Nothing
            Comm.YTGlobal.ShowErr("模板文件丢失！")
            Response.End()
        End If

        ' The template is split on "∮". Segment 0 is the page, and segments 1 to 3 are optional
        ' blocks inserted at the {@html(n)@} placeholders, so a flag that selects a block needs
        ' that segment to exist.
        Arr = Split(TmpStr, "∮")

        If Optional1arr(1) = "1" Then
            Arr(0) = Replace(Arr(0), "{@html(1)@}", Arr(1))
        Else
            Arr(0) = Replace(Arr(0), "{@html(1)@}", "")
        End If
        If Optional1arr(2) = "1" Then
            Arr(0) = Replace(Arr(0), "{@html(2)@}", Arr(2))
        Else
            Arr(0) = Replace(Arr(0), "{@html(2)@}", "")
        End If
        ' Block 3 appears only when the record is not in editor mode and flag 3 is not "0".
        If Optional1arr(0) = "1" OrElse Optional1arr(3) = "0" Then
            Arr(0) = Replace(Arr(0), "{@html(3)@}", "")
        Else
            Arr(0) = Replace(Arr(0), "{@html(3)@}", Arr(3))
        End If

        Arr(0) = Replace(Arr(0), "{@optional(0)@}", Optional1arr(0))
        Arr(0) = Replace(Arr(0), "{@optional(1)@}", Optional1arr(1))
        Arr(0) = Replace(Arr(0), "{@optional(2)@}", Optional1arr(2))
        Arr(0) = Replace(Arr(0), "{@optional(3)@}", Optional1arr(3))
        TmpStr = Arr(0)

        Arr = Nothing

        ' Each column name loses its first two characters ("I_") and is lowercased, so column
        ' I_Title with the value "abc" yields 'title':'abc'.
        For N As Integer = 0 To Dt.Columns.Count - 1
            Sqlstr.Append(",'").Append(LCase(Mid(Dt.Columns(N).ColumnName, 3))).Append("':'").Append(Dt.Rows(0)(N).ToString).Append("'")
        Next
        Sqlstr.Remove(0, 1)
        InfoData = Sqlstr.ToString


        ' The label handler gets the loaded table so template labels can read the record.
        ' Disposing a DataTable does not clear its rows, so the lookups during ShowTemplate still
        ' find them.
        TF.OtherLabelObject = New Other
        TF.OtherLabelObject.InfoDt = Dt
        Dt.Dispose()
        Container.InnerHtml = TF.ShowTemplate("", TmpStr)
        TF.OtherLabelObject.InfoDt.Dispose()
        TF.OtherLabelObject = Nothing
        TF = Nothing
    End Sub

    ''' <summary>
    ''' Template label callback. The label "getinfodata" with a field name in A returns that column
    ''' from row 0, and any other label is returned as its own name.
    ''' </summary>
    Public Class Other
        Public InfoDt As DataTable
        Function OtherLabel(ByVal L As String, ByVal A As String) As String
            Dim returnStr As String = ""
            If L = "getinfodata" Then
                ' The name is wrapped in commas so only whole names match: "title" matches
                ' ",title,", but "itle" does not.
                If InStr(",userid,id,cityid,citypath,categoryid,categorypath,title,startdate,stopdate,text,pic,pics,previewpic,mark,top,bidding,biddingstopdate,color,optional,rannum,realname,email,qq,tel,ip,popularity,adddate,int_1,int_2,int_3,int_4,int_5,int_6,int_7,int_8,int_9,int_10,int_11,int_12,int_13,int_14,int_15,str_1,str_2,str_3,str_4,str_5,str_6,str_7,str_8,str_9,str_10,str_11,str_12,str_13,str_14,str_15,numeric_1,numeric_2,numeric_3,numeric_4,numeric_5,longstr_1,longstr_2,pic_1,text_1,text_2,date_1,date_2,", "," & A & ",") > 0 Then
                    returnStr = InfoDt.Rows(0)("I_" & A).ToString
                Else
                    ' For a name not in the list, the handler returns a "field not found" message
                    ' that includes A.
                    returnStr = "未找到字段" & Chr(-24144) & A & Chr(-24143)
                End If
            Else
                returnStr = L
            End If

            Return returnStr
        End Function
    End Class
End Class
