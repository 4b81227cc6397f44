Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Text
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Configuration

''' <summary>
''' Handles the form post that creates a new listing. It checks the poster and their limits,
''' validates the form fields, works out what to charge, inserts one Info row, and then settles
''' virtual currency and writes a script reply.
''' </summary>
Public Class _INFOSAVE
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs in this order: login and post checks, then the category and city lookup, then posting
    ''' limits (members by user ID, anonymous posters by IP), then the charge, field validation, and
    ''' review flags, then the insert, and finally billing and the reply. Every ShowErr or
    ''' CheckLogin failure is expected to stop the page before the insert.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim C_ID, CityID, T_ModuleID, I_ID, TModuleID, TMark, InfoS, Virtual As Integer
        Call CheckLogin("")
        Call ChkPost()

        Dim ExPrice As Integer
        Dim CityName As String = ""
        Dim ColorText As String
        Dim CityPath As String = ""
        ' C_ID and CityPath come from this call. A C_ID of 0 is rejected by the validation below,
        ' and both values are written into the row.
        Call GetCID(C_ID, CityPath, CityID, CityName, T_ModuleID)
        Dim Email As String
        Dim UID, Consume As Integer
        Dim IsReview, MorePic As String
        Dim PicCount As Integer
        Dim smpic, QQ, RanNum, RealName As String
        Dim SQL As System.Text.StringBuilder
        Dim ten, StopDate, Text, Tel, TempStr As String
        Dim xArr() As String
        Dim Title As String
        Dim TID As Integer
        Dim TName As String = ""
        Dim TPath As String = ""
        ' The category comes only from the query string. CheckTID supplies TPath, TName and TMark.
        ' TPath is split on commas later, both for pricing and for the names in the billing note.
        TID = Strint(Request.QueryString("TID"))
        Call CheckTID(TID, TPath, TModuleID, TName, TMark)
        If TID = 0 Then Call ShowErr("非法提交！")
        ExPrice = 0
        PicCount = 0
        Consume = 0
        Dim sPower As Integer = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        ' This is an unfinished query that the seconds value is appended to. For example,
        ' appending 60 makes it find any row added less than 60 seconds ago.
        ten = "Select Top 1 I_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where DateDiff(s,I_AddDate,GetDate())<"
        Dim VSQL As System.Text.StringBuilder
        Dim CategoryXml As XmlDocument
        Dim rs As DataTable
        If sPower > 0 Then
            If Strint(GetCache("webset")(49)) > 0 Then
                ' The member interval check uses webset entry 49 as seconds and looks only at this
                ' user's rows.
                If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, ten & Strint(GetCache("webset")(49)) & " And I_UserID=" & sPower)) > 0 Then Call ShowErr("信息发布间隔时间为 " & GetCache("webset")(49) & " 秒,请稍候发布！")
            End If
            '判断每日发布数量
            If Strint(GetCache("webset")(54)) > 0 Then
                ' This counts the member's rows added since midnight today. Reaching webset entry
                ' 54 blocks the post, so with a value of 5 the sixth post of the day is refused.
                If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(I_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_AddDate>='" & DateTime.Today & "' And I_UserID=" & sPower)) >= Strint(GetCache("webset")(54)) Then Call ShowErr("会员每天最多发布 " & GetCache("webset")(54) & " 条信息！")
            End If
            If GetCache("webset")(22) = "1" Then Call CheckCode()
            If GetCache("webset")(27) = "1" Then Call CheckVerify()
            ' This reads the member's balance and their running post count. The code assumes the
            ' user row exists, because it reads Rows(0) directly.
            rs = DbHelper.ExecuteDataset("Select U_Virtual,U_Infos From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & sPower).Tables(0)
            Virtual = rs.Rows(0)("U_Virtual")
            InfoS = rs.Rows(0)("U_Infos")
            rs.Dispose()
            rs = Nothing
            ' Locking happens when the stored count is already at or over webset entry 55. With a
            ' limit of 100 and U_Infos of 100, U_Mark is set to 0, the user is logged out, and the
            ' response ends before any insert.
            If Val(GetCache("webset")(55)) > 0 Then
                If InfoS >= Val(GetCache("webset")(55)) Then
                    DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_Mark=0 Where U_ID=" & sPower)
                    Response.Write("<script type=""text/javascript"">alert('您发布的信息数超过最大限制，账号已被锁定。');</script>")
                    Call VelroLor.Comm.User.OutLogin("index.aspx")
                    Response.End()
                End If
            End If
            UID = Strint(GetCache("webset")(20))
        Else
            If Strint(GetCache("webset")(50)) > 0 Then
                If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, ten & Strint(GetCache("webset")(50)) & " And I_IP='" & getIP() & "' And I_UserID=1")) > 0 Then Call ShowErr("信息发布间隔时间为 " & GetCache("webset")(50) & " 秒,请稍候发布！")
            End If
            If GetCache("webset")(23) = "1" Then Call CheckCode()
            If GetCache("webset")(28) = "1" Then Call CheckVerify()
            UID = Strint(GetCache("webset")(21))
        End If

        ' UID becomes the I_Mark value and is either 0 or 1. When it is 0, the anonymous reply
        ' below tells the poster to wait for review.
        If UID <> 0 Then UID = 1

        xArr = Split(TPath, ",")
        CategoryXml = LoadCacheList("category")
        ' This walks the category path from its deepest usable element back to index 2 and takes
        ' the first nonzero t_money as the extra price. With five elements (UBound 4), it checks
        ' index 3 and then index 2. Every ID in that range must have a node in the cached category
        ' list.
        For i = UBound(xArr) - 1 To 2 Step -1
            ExPrice = Strint(CategoryXml.DocumentElement.SelectSingleNode("category[@t_id='" & xArr(i) & "']").Attributes("t_money").Value)
            If ExPrice > 0 Then Exit For
        Next
        CategoryXml = Nothing
        xArr = Nothing

        TempStr = ""
        If sPower > 0 Then
            ' The member's cost is the base fee from virset entry 4 plus the category price. With
            ' a base of 2, a price of 5 and a balance of 6, the cost of 7 is refused.
            Consume = Strint(GetCache("virset")(4)) + ExPrice
            If Consume > Virtual Then
                Call ShowErr("您的" & GetCache("VirSet")(0) & "不足请先充值！")
            End If
        Else
            ' Anonymous posters have to log in for a paid category, or whenever webset entry 19 is
            ' "0". CheckLogin is given a script that sends them back to InfoAdd.aspx after login.
            If ExPrice > 0 Then
                TempStr = TName & "为收费栏目,请先登陆!"
            Else
                If GetCache("webset")(19) = "0" Then TempStr = "请先登陆"
            End If
            If TempStr <> "" Then Call CheckLogin("<script>alert('" & TempStr & "');location='login.aspx?Page=" & PageLink("InfoAdd.aspx") & "'</script>")
        End If

        RanNum = ReplaceTitle(Request.Form("RanNum"))
        StopDate = Request.Form("StopDate") & ""
        ' A StopDate that is not a date is treated as a number of days from today. For example,
        ' "30" becomes today plus 30. A value that yields 0 days gives today, and the check below
        ' rejects that.
        If Not IsDate(StopDate) Then StopDate = DateAdd("d", Strint(StopDate), Today)
        Email = ReplaceTitle(Request.Form("Email"))
        QQ = ReplaceTitle(Request.Form("QQ"))
        Tel = ReplaceTitle(Request.Form("Tel"))
        RealName = ReplaceTitle(Request.Form("RealName"))
        Title = ReplaceTitle(Request.Form("Title"))
        Text = Request.Form("Text")
        ' The random code must be 14 to 18 characters, and its first eight must read as year (4),
        ' month (2) and day (2).
        If Len(RanNum) >= 14 AndAlso Len(RanNum) <= 18 Then
            If Not IsDate(Left(RanNum, 4) & "-" & Mid(RanNum, 5, 2) & "-" & Mid(RanNum, 7, 2)) Then Call ShowErr("随机码错误！")
        Else
            Call ShowErr("随机码错误！")
        End If
        ' Email, QQ and Tel are optional, but each one that is given must match its pattern. Tel
        ' may match either the tel or the mobile pattern.
        If Title = "" OrElse Text = "" OrElse C_ID = 0 OrElse TID = 0 _
            OrElse CDate(StopDate) <= Today _
            OrElse (Email <> "" And Not ReTest(Email, "email")) _
            OrElse (QQ <> "" And Not ReTest(QQ, "qq")) _
            OrElse (Tel <> "" And Not ReTest(Tel, "tel") And Not ReTest(Tel, "mobile")) Then
            Call ShowErr("非法提交！")
        End If
        ' Webset entry 51 is a list of blocked substrings, one per line. Any non-empty entry found
        ' anywhere inside Tel rejects the post.
        If Tel <> "" And GetCache("webset")(51) <> "" Then
            xArr = Split(GetCache("webset")(51), vbCrLf)
            For i = 0 To UBound(xArr)
                If xArr(i) <> "" Then
                    If InStr(Tel, xArr(i)) > 0 Then
                        xArr = Nothing
                        Call ShowErr("电话号码已被禁用！")
                        Exit For
                    End If
                End If
            Next
            xArr = Nothing
        End If
        MorePic = ""
        ColorText = ""
        smpic = ""
        ' IsReview is built as four comma-separated flags, for text, colour, preview picture and
        ' more pictures, for example "1,0,1,1". Anonymous posters use webset entries 30, 36, 42
        ' and 34.
        If sPower = 0 Then
            If GetCache("webset")(30) = "1" Then
                IsReview = "1"
                ' Single quotes are doubled after converting UBB to HTML. That keeps the text
                ' inside the quoted SQL literal built below.
                Text = Ubb.ubb2html(Text).ToString.Replace("'", "''")
            Else
                Text = ReplaceText(Text)
                IsReview = "0"
            End If
            If GetCache("webset")(36) = "1" Then
                ColorText = ReplaceTitle(Request.Form("Color"))
                IsReview &= ",1"
            Else
                IsReview &= ",0"
            End If
            If GetCache("webset")(42) = "1" Then
                smpic = ExtractionPic(RanNum, ReplaceTitle(Request.Form("PreviewPic")))
                If smpic <> "" Then PicCount = 1
                IsReview &= ",1"
            Else
                IsReview &= ",0"
            End If
            ' In HTML mode, the pictures are taken from the body and counted by "<img"
            ' occurrences. Otherwise they come from the Pic field, and each comma-separated item
            ' counts as one.
            If GetCache("webset")(34) <> "0" Then
                If GetCache("webset")(30) <> "0" Then
                    MorePic = ExtractionPic(RanNum, Text)
                    PicCount += Regex.Matches(Text, "<img", RegexOptions.IgnoreCase).Count
                Else
                    MorePic = ExtractionPic(RanNum, ReplaceTitle(Request.Form("Pic")))
                    If MorePic <> "" Then PicCount += (UBound(Split(MorePic, ",")) + 1)
                End If
                IsReview &= ",1"
            Else
                IsReview &= ",0"
            End If
        Else
            '*****************
            '   判断虚拟币
            '*****************
            If GetCache("webset")(29) = "1" And GetCache("VirSet")(9) = "0" Then
                ' For members, each feature also needs its VirSet flag to be "0". The settings
                ' used are webset entries 29, 35, 41 and 33, paired with VirSet entries 9, 5, 6
                ' and 7.
                IsReview = "1"
                Text = Ubb.ubb2html(Text).ToString.Replace("'", "''")
            Else
                Text = ReplaceText(Text)
                IsReview = "0"
            End If
            If GetCache("webset")(35) = "1" And GetCache("VirSet")(5) = "0" Then
                ColorText = ReplaceTitle(Request.Form("Color"))
                IsReview &= ",1"
            Else
                IsReview &= ",0"
            End If
            If GetCache("webset")(41) = "1" And GetCache("VirSet")(6) = "0" Then
                smpic = ExtractionPic(RanNum, ReplaceTitle(Request.Form("PreviewPic")))
                If smpic <> "" Then PicCount = 1
                IsReview &= ",1"
            Else
                IsReview &= ",0"
            End If
            If GetCache("webset")(33) <> "0" And GetCache("VirSet")(7) = "0" Then
                If GetCache("webset")(29) <> "0" Then
                    MorePic = ExtractionPic(RanNum, Text)
                    PicCount += Regex.Matches(Text, "<img", RegexOptions.IgnoreCase).Count
                Else
                    MorePic = ExtractionPic(RanNum, ReplaceTitle(Request.Form("Pic")))
                    If MorePic <> "" Then PicCount += (UBound(Split(MorePic, ",")) + 1)
                End If
                IsReview &= ",1"
            Else
                IsReview &= ",0"
            End If
        End If

        If sPower = 0 Then sPower = 1

        ' The column list (SQL) and the value list (VSQL) are built in parallel. Every optional
        ' column must be appended to both, in the same order, or the insert will not line up.
        SQL = New System.Text.StringBuilder
        VSQL = New System.Text.StringBuilder
        SQL.Append("Insert Into [").Append(ConfigurationManager.AppSettings("TablePrefix")).Append("Info] (I_UserID,I_Title,I_Text,I_CityID,I_CityPath,I_CategoryID,I_CategoryPath,I_Pic,I_PreviewPic,I_StopDate,I_Mark,I_Optional,I_Rannum,I_Color,I_IP,I_RealName,I_Email,I_QQ,I_Tel")
        VSQL.Append(" Values (").Append(sPower).Append(",'").Append(Title).Append("','").Append(Text).Append("',").Append(C_ID).Append(",'").Append(CityPath).Append("',").Append(TID).Append(",'").Append(TPath).Append("','").Append(MorePic).Append("','").Append(smpic).Append("','").Append(StopDate).Append("',").Append(UID).Append(",'").Append(IsReview).Append("','").Append(RanNum).Append("','").Append(ColorText).Append("','").Append(getIP()).Append("','").Append(RealName).Append("','").Append(Email).Append("','").Append(QQ).Append("','").Append(Tel).Append("'")

        ' Only numeric_1 to numeric_5 values that are present and numeric are written, formatted
        ' to two decimals with no grouping, so "1234.5" becomes "1234.50".
        For j = 1 To 5
            If Not IsNothing(Request.Form("numeric_" & j)) Then
                TempStr = Request.Form("numeric_" & j)
                If IsNumeric(TempStr) Then
                    SQL.Append(",I_numeric_").Append(j)
                    VSQL.Append(",").Append(FormatNumber(TempStr, 2, TriState.True, TriState.False, TriState.False))
                End If
            End If
        Next
        ' Both date columns are always written. A non-date value falls back to a day offset from
        ' today, the same way StopDate does.
        SQL.Append(",I_Date_1")
        TempStr = Request.Form("date_1") & ""
        If IsDate(TempStr) Then
            VSQL.Append(",'").Append(TempStr).Append("'")
        Else
            VSQL.Append(",'").Append(DateAdd("d", Strint(TempStr), Today)).Append("'")
        End If
        SQL.Append(",I_Date_2")
        TempStr = Request.Form("date_2") & ""
        If IsDate(TempStr) Then
            VSQL.Append(",'").Append(TempStr).Append("'")
        Else
            VSQL.Append(",'").Append(DateAdd("d", Strint(TempStr), Today)).Append("'")
        End If
        ' The free-text fields are cut to fixed lengths: 500 for the long strings, 5000 for the
        ' text fields and 50 for the str fields. Empty results leave their column out.
        TempStr = Left(ReplaceTitle(Request.Form("Longstr_1")), 500)
        If TempStr <> "" Then
            SQL.Append(",I_Longstr_1")
            VSQL.Append(",'").Append(TempStr).Append("'")
        End If
        TempStr = Left(ReplaceTitle(Request.Form("Longstr_2")), 500)
        If TempStr <> "" Then
            SQL.Append(",I_Longstr_2")
            VSQL.Append(",'").Append(TempStr).Append("'")
        End If
        TempStr = Left(ReplaceText(Request.Form("text_1")), 5000)
        If TempStr <> "" Then
            SQL.Append(",I_text_1")
            VSQL.Append(",'").Append(TempStr).Append("'")
        End If
        TempStr = Left(ReplaceText(Request.Form("text_2")), 5000)
        If TempStr <> "" Then
            SQL.Append(",I_text_2")
            VSQL.Append(",'").Append(TempStr).Append("'")
        End If
        For j = 1 To 15
            TempStr = Request.Form("int_" & j)
            ' A zero int value is treated as absent and its column is omitted.
            If Strint(TempStr) <> 0 Then
                SQL.Append(",I_int_").Append(j)
                VSQL.Append(",").Append(Strint(TempStr))
            End If
            TempStr = Left(ReplaceTitle(Request.Form("str_" & j)), 50)
            If TempStr <> "" Then
                SQL.Append(",I_str_").Append(j)
                VSQL.Append(",'").Append(TempStr).Append("'")
            End If
        Next
        TempStr = Left(ReplaceTitle(Request.Form("pic_1")), 500)
        If TempStr <> "" Then
            TempStr = ExtractionPic(RanNum, TempStr)
            If TempStr <> "" Then
                SQL.Append(",I_pic_1")
                VSQL.Append(",'").Append(TempStr).Append("'")
                PicCount += (UBound(Split(TempStr, ",")) + 1)
            End If
        End If

        ' I_pics totals the preview picture, the body or Pic pictures, and the pic_1 pictures.
        SQL.Append(",I_pics")
        VSQL.Append(",").Append(PicCount)
        ' UpdateUp receives all three picture lists joined by commas, so empty lists can leave
        ' empty segments such as ",,".
        Call UpdateUp(MorePic & "," & smpic & "," & TempStr, RanNum)
        ' After this call, I_ID is used as the new record's number in the billing notes.
        DbHelper.ExecuteNonQuery(I_ID, SQL.ToString & ")" & VSQL.ToString & ")")
        ' Both builders are cleared so that VSQL can be reused to collect category names for the
        ' billing note.
        SQL.Remove(0, SQL.Length)
        VSQL.Remove(0, VSQL.Length)

        If sPower = 1 Then
            TempStr = ""
            If UID = 0 Then TempStr = "，请等待信息审核"
            Response.Write("<script type=""text/javascript"">alert('恭喜您！信息发布成功" & TempStr & "！');location='Index.aspx';</script>")
        Else
            ' The category price is billed separately, with category names along the path from
            ' shallow to deep. It is then taken out of Consume so only the base fee remains.
            If ExPrice > 0 Then
                xArr = Split(TPath, ",")
                CategoryXml = LoadCacheList("category")
                For i = 2 To UBound(xArr) - 1
                    VSQL.Append(" ").Append(CategoryXml.DocumentElement.SelectSingleNode("category[@t_id='" & xArr(i) & "']").Attributes("t_name").Value)
                Next
                CategoryXml = Nothing
                xArr = Nothing
                Call VirtualConsume(1, ExPrice, sPower, "发布信息到收费栏目(" & VSQL.ToString & " ),信息编号" & I_ID)
                Consume = Consume - ExPrice
            End If
            ' A positive remainder is charged. A negative base fee is passed as a reward instead,
            ' so a base of -3 with no category price credits the member.
            If Consume > 0 Then
                Call VirtualConsume(1, Consume, sPower, "发布信息收费,信息编号" & I_ID)
            ElseIf Consume < 0 Then
                Call VirtualConsume(0, Consume, sPower, "发布信息奖励,信息编号" & I_ID)
            End If
            Call DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_Infos=U_Infos+1 Where U_ID=" & sPower)
            Response.Write("<script type=""text/javascript"">alert('恭喜您！发布成功！');")
            If Val(GetCache("webset")(55)) > 0 Then
                If (InfoS + 1) = Val(GetCache("webset")(55)) Then Response.Write("alert('您发布的信息数量已达最大限制数，请先清理你的信息。(如果继续发布将锁定您的账号)');")
            End If
            Response.Write("location='UserCenter/UserInfo.aspx';</script>")
        End If
        VSQL = Nothing
        SQL = Nothing
    End Sub

End Class
