' Edits one coupon row chosen by the ID query value, after an admin login and permission check.
' Page_Load loads the coupon joined to its owning user row and keeps C_RanNum in R and the owner's
' U_ID in ComID on every request. On the first request it also fills the form. Button1_Click
' validates the inputs, clears F_DY on the upload rows that share R, writes the coupon back and
' returns to that owner's list. It relies on R and ComID, which ASP.NET sets first because Load
' fires before postback events.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports system.web
Imports system.web.httpcontext
Imports system.web.httpserverutility
Imports system.web.security
Imports VelroLor.Comm
Imports VelroLor.Data
Partial Class Admin_ComCoupons
    Inherits System.Web.UI.Page
    Public ThisID As Integer
    Public ComID As Integer
    Private Dt As DataTable
    Private R As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ThisJiFen As Integer = 0
        Dim ThisPath As String = ",0,"
        Admin.CheckLogin(ThisJiFen, ThisPath)
        If Admin.CheckPermissions("50|51") = False Then
            Response.Write("您无权管理商铺！")
            Response.End()
        End If
        ThisID = YTGlobal.Strint(Request.QueryString("ID"))
        ' The join returns no row when the ID has no coupon, or its C_ComID matches no user, and
        ' the check below stops there.
        Dt = DbHelper.ExecuteDataset("Select U_ID,U_ComName,C_Title,C_RanNum,C_Text,C_PreviewPic,C_Pic,C_StopDate,C_Tj From [" & ConfigurationManager.AppSettings("TablePrefix") & "User],[" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] Where U_ID=C_ComID And C_ID=" & ThisID).Tables(0)
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Dt = Nothing
            Response.Write("参数错误！")
            Response.End()
        End If
        ' R and ComID are read outside the IsPostBack block because the click handler needs them
        ' on the postback.
        R = Dt.Rows(0)("C_RanNum")
        ComID = Dt.Rows(0)("U_ID")
        If Not IsPostBack Then
            C_Title.Text = Dt.Rows(0)("C_Title")
            C_RanNum.Value = Dt.Rows(0)("C_RanNum")
            ' The stored text holds <br /> and &nbsp;. These are turned back into CR LF and spaces
            ' for editing.
            C_Text.Text = Dt.Rows(0)("C_Text").ToString.Replace("<br />", Chr(13) & Chr(10)).Replace("&nbsp;", " ")
            C_PreviewPic.Value = Dt.Rows(0)("C_PreviewPic").ToString
            C_Pic.Value = Dt.Rows(0)("C_Pic").ToString
            C_StopDate.Text = String.Format("{0:yyyy-MM-dd}", Dt.Rows(0)("C_StopDate"))
            ' When C_Tj is not 1, the box keeps the state it has in the markup.
            If Dt.Rows(0)("C_Tj")=1 Then C_Tj.Checked = True
        End If
        Dt.Dispose()
        Dt = Nothing
    End Sub
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Title, Text, PreviewPic, Pic As String
        Title = YTGlobal.ReplaceTitle(C_Title.Text)
        If Title = "" Then
            YTGlobal.ShowErr("请填写标题！")
            Response.End()
        End If
        Text = YTGlobal.ReplaceText(C_Text.Text)
        If Text = "" Then
            YTGlobal.ShowErr("请填写简介！")
            Response.End()
        End If
        ' Each picture field goes through ReplaceTitle, then ExtractionPic with R. An empty result
        ' counts as no upload and stops the save.
        PreviewPic = YTGlobal.ExtractionPic(R, YTGlobal.ReplaceTitle(C_PreviewPic.Value))
        If PreviewPic = "" Then
            YTGlobal.ShowErr("请上传略缩图！")
            Response.End()
        End If
        Pic = YTGlobal.ExtractionPic(R, YTGlobal.ReplaceTitle(C_Pic.Value))
        If Pic = "" Then
            YTGlobal.ShowErr("请上传优惠券！")
            Response.End()
        End If
        If Not IsDate(C_StopDate.Text) Then
            YTGlobal.ShowErr("请选择有效期！")
            Response.End()
        End If
        ' This runs before the coupon update and affects every upload row with this R, not only
        ' the two pictures.
        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum='" & R & "'")
        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] Set C_Tj=" & If(C_Tj.Checked, 1, 0) & ",C_Title='" & Title.Replace("'", "''") & "',C_PreviewPic='" & PreviewPic.Replace("'", "''") & "',C_Text='" & Text.Replace("'", "''") & "',C_Pic='" & Pic.Replace("'", "''") & "',C_StopDate='" & String.Format(CDate(C_StopDate.Text), "yyyy-MM-dd") & "' Where C_ID=" & ThisID)
        Response.Write("<script>alert('修改成功。');location='Admin_ComCouponsList.aspx?ComID=" & ComID & "';</script>")
        ' The redirect script is already written, but this still runs before Response.End. It
        ' passes both picture values together to ExtractionPic and turns the commas into pipes.
        YTGlobal.UpDateFile(YTGlobal.ExtractionPic(R, PreviewPic & Pic).Replace(",", "|"), "")
        Response.End()
    End Sub
End Class
