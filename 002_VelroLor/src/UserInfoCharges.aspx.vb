' Lets a logged-in member buy paid add-ons for one of their own info listings, paying from a
' virtual currency balance. Page_Load loads the listing by query-string ID for the current user
' only, and unpacks its comma-separated option flags. When act=save, it turns on each add-on that
' the cached settings allow, that is not already active and that the form asked for. The costs are
' summed and checked against the balance, then written to the Info row in one UPDATE. Each add-on
' is then debited through VirtualConsume before the page redirects to the edit page.
Imports System.Configuration
Imports System.Data.SqlClient
Imports VelroLor.Comm
Imports VelroLor.Data

Partial Public Class _UserCenter_UserInfoCharges
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Virtual holds the user's current balance, and Bidding holds the listing's stored bid price.
    ''' </summary>
    Public ThisID, UserID, Virtual, Bidding As Integer
    Public DName, InfoTitle, BiddingStopDate, InfoText As String
    ''' <summary>
    ''' The first four flags are unpacked from I_Optional by position, in the order editor, color,
    ''' preview picture, picture.
    ''' </summary>
    Public UseColor, UseEditor, UsePreviewPic, UsePic, Mark As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ThisID = YTGlobal.Strint(Request.QueryString("ID"))
        ' The script passed in sends a visitor who is not logged in to the login page, with a
        ' return link back to this page and its ID.
        YTGlobal.CheckLogin("<script>alert('请先登陆！');location='" & YTGlobal.PageLink(ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=UserCenter/UserInfoCharges.aspx?ID=" & ThisID) & "'</script>")
        UserID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))

        DName = YTGlobal.GetCache("VirSet")(1) & YTGlobal.GetCache("VirSet")(0)

        Virtual = DbHelper.ExecuteScalar(CommandType.Text, "Select U_Virtual From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & UserID)

        ' Filtering on both I_ID and I_UserID loads a listing only for its owner; if nothing
        ' matches, the response ends with no output.
        Dim dt As DataTable = DbHelper.ExecuteDataset("Select I_Title,I_Optional,I_Mark,I_Bidding,I_BiddingStopDate,I_Text,I_Pic,I_StopDate From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_ID=" & ThisID & " And I_UserID=" & UserID).Tables(0)

        If dt.Rows.Count = 0 Then
            dt.Dispose()
            dt = Nothing
            Response.End()
        End If

        InfoTitle = dt.Rows(0)("I_Title").ToString()

        ' I_Optional is expected to hold at least four comma-separated values, which are read by
        ' index below.
        Dim tmp As String() = Split(dt.Rows(0)("I_Optional"), ",")
        Mark = dt.Rows(0)("I_Mark")
        Bidding = dt.Rows(0)("I_Bidding")
        BiddingStopDate = dt.Rows(0)("I_BiddingStopDate").ToString()
        InfoText = dt.Rows(0)("I_Text").ToString()
        Dim Pic As String = dt.Rows(0)("I_Pic").ToString()
        Dim StopDate As String = dt.Rows(0)("I_StopDate").ToString()
        dt.Dispose()
        dt = Nothing

        UseEditor = tmp(0)
        UseColor = tmp(1)
        UsePreviewPic = tmp(2)
        UsePic = tmp(3)
        tmp = Nothing

        If LCase(Request.QueryString("act")) = "save" Then

            ' uses is the running total; uses2 to uses6 each keep one add-on's price so it can be
            ' debited with its own description.
            Dim uses, uses2, uses3, uses4, uses5, uses6, BiddingPrice, BiddingDay As Integer
            uses = 0
            uses2 = 0
            uses4 = 0
            uses3 = 0
            uses5 = 0
            uses6 = 0
            BiddingPrice = 0
            BiddingDay = 0

            Dim dd As String
            ' Every add-on block follows this pattern: a settings flag, a nonzero price in VirSet,
            ' the add-on not yet active, and the form posting "1". For example, if VirSet(5) is
            ' "10", uses2 and uses both become 10.
            If YTGlobal.GetCache("webset")(35) = "1" And YTGlobal.GetCache("VirSet")(5) <> "0" And UseColor = 0 And Request.Form("Color") = "1" Then
                UseColor = 1
                uses2 = YTGlobal.Strint(YTGlobal.GetCache("VirSet")(5))
                uses = uses2
            End If
            If YTGlobal.GetCache("webset")(41) = "1" And YTGlobal.GetCache("VirSet")(6) <> "0" And UsePreviewPic = "0" And Request.Form("PreviewPic") = "1" Then
                UsePreviewPic = "1"
                uses += YTGlobal.Strint(YTGlobal.GetCache("VirSet")(6))
                uses4 = YTGlobal.Strint(YTGlobal.GetCache("VirSet")(6))
            End If
            If YTGlobal.GetCache("webset")(33) <> "0" And YTGlobal.GetCache("VirSet")(7) <> "0" And UsePic = "0" And Request.Form("Pic") = "1" Then
                UsePic = "1"
                uses += YTGlobal.Strint(YTGlobal.GetCache("VirSet")(7))
                uses3 = YTGlobal.Strint(YTGlobal.GetCache("VirSet")(7))
            End If
            dd = ""

            If YTGlobal.GetCache("webset")(29) = "1" And YTGlobal.GetCache("VirSet")(9) <> "0" And UseEditor = "0" And Request.Form("Editor") = "1" Then
                UseEditor = "1"
                uses += YTGlobal.Strint(YTGlobal.GetCache("VirSet")(9))
                uses5 = YTGlobal.Strint(YTGlobal.GetCache("VirSet")(9))
                If Pic <> "" Then
                    ' The comma list in I_Pic becomes image tags appended to the text, so
                    ' "a.jpg,b.jpg" yields two img elements, each prefixed with WebPath. Single
                    ' quotes are doubled for the SQL literal.
                    dd += ",I_Text='" & Replace(InfoText & "<br /><img src=""" & ConfigurationManager.AppSettings("WebPath") & Replace(Pic, ",", """ /><br /><img src=""" & ConfigurationManager.AppSettings("WebPath")) & """ />", "'", "''") & "'"
                End If
            End If

            ' This add-on, unlike the others, requires its settings flag to equal "0".
            If YTGlobal.GetCache("webset")(20) = "0" And YTGlobal.GetCache("VirSet")(10) <> "0" And Mark = 0 And Request.Form("Mark") = "1" Then
                dd += ",I_Mark=1"
                uses += YTGlobal.Strint(YTGlobal.GetCache("VirSet")(10))
                uses6 = YTGlobal.Strint(YTGlobal.GetCache("VirSet")(10))
            Else
                Mark = 0
            End If

            ' A bid can be bought when there is no current bid or its stop date has passed. It
            ' costs the daily price times the days, so 5 per day for 7 days adds 35.
            If YTGlobal.GetCache("webset")(38) = "1" And (Bidding = 0 Or DateDiff("D", Today, CDate(BiddingStopDate)) < 0) And YTGlobal.Strint(Request.Form("Bidding")) > 0 And YTGlobal.Strint(Request.Form("BiddingStopDate")) > 0 Then
                dd &= ",I_Bidding=" & YTGlobal.Strint(Request.Form("Bidding")) & ",I_BiddingStopDate=DateAdd(day," & YTGlobal.Strint(Request.Form("BiddingStopDate")) & ",getdate())"
                uses += YTGlobal.Strint(Request.Form("Bidding")) * YTGlobal.Strint(Request.Form("BiddingStopDate"))
                BiddingPrice = YTGlobal.Strint(Request.Form("Bidding"))
                BiddingDay = YTGlobal.Strint(Request.Form("BiddingStopDate"))
                ' When the bid lasts longer than the listing's remaining days, the listing's stop
                ' date moves to today plus the bid days.
                If BiddingDay > DateDiff("d", Today, StopDate) Then
                    dd &= ",I_StopDate='" & DateAdd("d", BiddingDay, Today) & "'"
                End If
            Else
                Bidding = 0
            End If
            ' If no chargeable option was chosen, the request ends without writing anything.
            If uses <= 0 Then Response.End()
            If uses > Virtual Then YTGlobal.ShowErr("您的" & YTGlobal.GetCache("VirSet")(0) & "不足请先充值！")
            ' All four flags are written back in their original order, together with any extra
            ' assignments gathered in dd.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Set I_Optional='" & UseEditor & "," & UseColor & "," & UsePreviewPic & "," & UsePic & "'" & dd & " Where I_ID=" & ThisID)
            If uses2 > 0 Then YTGlobal.VirtualConsume(1, uses2, UserID, "信息标题上色收费,信息编号" & ThisID)
            If uses4 > 0 Then YTGlobal.VirtualConsume(1, uses4, UserID, "信息上传预览图片收费,信息编号" & ThisID)
            If uses3 > 0 Then YTGlobal.VirtualConsume(1, uses3, UserID, "信息上传图片收费,信息编号" & ThisID)
            If uses5 > 0 Then YTGlobal.VirtualConsume(1, uses5, UserID, "信息编辑器收费,信息编号" & ThisID)
            If uses6 > 0 Then YTGlobal.VirtualConsume(1, uses6, UserID, "信息审核收费,信息编号" & ThisID)
            ' The bid debit's description records the price per day, the currency name and the
            ' number of days.
            If BiddingPrice > 0 Then YTGlobal.VirtualConsume(1, BiddingPrice * BiddingDay, UserID, "信息竞价" & BiddingPrice & YTGlobal.GetCache("VirSet")(0) & "/天,共" & BiddingDay & "天,信息编号" & ThisID)
            Response.Redirect(YTGlobal.PageLink("UserInfoEdit.aspx") & "?ID=" & ThisID)
            Response.End()
        End If

    End Sub


End Class
