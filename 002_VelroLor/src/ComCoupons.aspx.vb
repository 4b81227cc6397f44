' Lets a logged-in shop owner add a coupon or edit one of their own coupons. Page_Load runs on
' every request before the button handler, so ThisID and ComID are always set when Button1_Click
' reads them. On first load, a coupon row matching both the query ID and the session user fills
' the form; if no row matches, the page falls back to add mode with a new random number.
' Button1_Click validates each field in turn, ending the response at the first failure. It then
' inserts or updates the row and hands the picture paths, keyed by the coupon's RanNum, to
' YTGlobal.UpDateFile.
Imports System.Web
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Configuration
Imports System.Data.SqlClient
Imports VelroLor.Comm
Imports VelroLor.Data
Partial Class _UserCenter_ComCoupons
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Coupon ID taken from the query string; 0 means add mode. On first load it is reset to 0 when
    ''' the user owns no row with that ID.
    ''' </summary>
    Public ThisID As Int32
    Public ComID As Int32
    Dim Dt As DataTable
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/ComCoupons.aspx") & "'</script>")
        ComID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        If DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & YTGlobal.PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If

        ' Read again on postbacks too, because Button1_Click decides between insert and update
        ' from this value.
        ThisID = YTGlobal.Strint(Request.QueryString("ID"))
        If Not IsPostBack Then
            If ThisID > 0 Then
                Dt = DbHelper.ExecuteDataset("Select C_Title,C_RanNum,C_Text,C_PreviewPic,C_Pic,C_StopDate From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] Where C_ID=" & ThisID & " And C_ComID=" & ComID).Tables(0)
                If Dt.Rows.Count > 0 Then
                    C_Title.Text = CStr(Dt.Rows(0)("C_Title"))
                    C_RanNum.Value = CStr(Dt.Rows(0)("C_RanNum"))
                    ' Turns the stored <br /> and &nbsp; markers back into line breaks and spaces
                    ' so the textbox shows editable plain text.
                    C_Text.Text = Dt.Rows(0)("C_Text").ToString.Replace("<br />", vbCrLf).Replace("&nbsp;", " ")
                    C_PreviewPic.Value = Dt.Rows(0)("C_PreviewPic").ToString
                    C_Pic.Value = Dt.Rows(0)("C_Pic").ToString
                    C_StopDate.Text = Format(Dt.Rows(0)("C_StopDate"), "yyyy-MM-dd")
                Else
                    ThisID = 0
                End If
                Dt.Dispose()
            End If
            ' Add mode only: the hidden field holds a new random number across the postback, and
            ' Button1_Click stores it as the coupon's C_RanNum.
            If ThisID = 0 Then
                C_RanNum.Value = YTGlobal.GetRanNum
            End If
        End If
    End Sub


    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim RanNum As String, PostText As String
        If ThisID > 0 Then
            ' When editing, the RanNum comes from the database row owned by this user, not from
            ' the posted hidden field. If no such row exists, ExecuteScalar yields Nothing,
            ' Nothing & "" gives "", and the check below rejects the post.
            RanNum = (DbHelper.ExecuteScalar(CommandType.Text, "Select C_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] Where C_ID=" & ThisID & " And C_ComID=" & ComID)) & ""
        Else
            RanNum = C_RanNum.Value
        End If
        If RanNum = "" Then
            YTGlobal.ShowErr("非法提交！") : Response.End()
        End If

        Dim Title As String = YTGlobal.ReplaceTitle(C_Title.Text)
        ' In a single-line If, the colon-joined Response.End runs only when the condition is true,
        ' so each check stops the request only on failure.
        If Title = "" Then YTGlobal.ShowErr("请填写标题！") : Response.End()

        Dim Text As String = YTGlobal.ReplaceText(C_Text.Text)
        If Text = "" Then YTGlobal.ShowErr("请填写简介！") : Response.End()

        Dim PreviewPic As String = YTGlobal.ExtractionPic( _
               RanNum, YTGlobal.ReplaceTitle(C_PreviewPic.Value))
        If PreviewPic = "" Then YTGlobal.ShowErr("请上传略缩图！") : Response.End()

        Dim Pic As String = YTGlobal.ExtractionPic(RanNum, YTGlobal.ReplaceTitle(C_Pic.Value))
        If Pic = "" Then YTGlobal.ShowErr("请上传优惠券！") : Response.End()

        If Not IsDate(C_StopDate.Text) Then
            YTGlobal.ShowErr("请选择有效期！")
            Response.End()
        End If

        ' Stores the date in a fixed yyyy-MM-dd form whatever format the user typed, since IsDate
        ' has already accepted it.
        Dim StopDate As String = Format(CDate(C_StopDate.Text), "yyyy-MM-dd")

        If ThisID = 0 Then
            ExecuteCommand("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] (C_Title,C_RanNum,C_Text,C_ComID,C_PreviewPic,C_Pic,C_StopDate) values (@Title,@RanNum,@Text,@ComID,@PreviewPic,@Pic,@StopDate)", _
                           New SqlParameter("@Title", Title), _
                           New SqlParameter("@RanNum", RanNum), _
                           New SqlParameter("@Text", Text), _
                           New SqlParameter("@ComID", ComID), _
                           New SqlParameter("@PreviewPic", PreviewPic), _
                           New SqlParameter("@Pic", Pic), _
                           New SqlParameter("@StopDate", StopDate))
            Response.Write("<script>alert('添加成功。');location='" & YTGlobal.PageLink("ComCoupons.aspx") & "';</script>")
        Else
            ' Sets F_DY to 0 on every UpFile row for this RanNum before the update.
            ' YTGlobal.UpDateFile, called after the update, then receives the pictures the coupon
            ' now uses.
            ExecuteCommand("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum=@RanNum", _
                           New SqlParameter("@RanNum", RanNum))
            ExecuteCommand("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] Set C_Title=@Title,C_PreviewPic=@PreviewPic,C_Text=@Text,C_Pic=@Pic,C_StopDate=@StopDate Where C_ID=" & ThisID, _
                           New SqlParameter("@Title", Title), _
                           New SqlParameter("@PreviewPic", PreviewPic), _
                           New SqlParameter("@Text", Text), _
                           New SqlParameter("@Pic", Pic), _
                           New SqlParameter("@StopDate", StopDate))
            Response.Write("<script>alert('修改成功。');location='" & YTGlobal.PageLink("ComCouponsList.aspx") & "';</script>")
        End If

        ' Runs for both insert and update. The two picture values are joined, passed through
        ' ExtractionPic again, and their commas are turned into the | separator passed to
        ' UpDateFile.
        YTGlobal.UpDateFile(YTGlobal.ExtractionPic(RanNum, PreviewPic & Pic).Replace(",", "|"), "")

        Response.End()
    End Sub

    ''' <summary>
    ''' Runs a statement with no result set through ExecuteReader; Using closes the reader as soon
    ''' as the call returns.
    ''' </summary>
    Private Sub ExecuteCommand(ByVal Sql As String, ByVal ParamArray Params() As SqlParameter)
        Using Dr As SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, Sql, Params)
        End Using
    End Sub
End Class
