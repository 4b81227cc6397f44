' Lists the session user's coupons one page at a time, with links to view, edit and delete them.
' Page_Load first sends users without a shop to ComEdit.aspx. It then handles act=del, builds the
' three link templates and sets YTPage.RecordCount for the pager. bindData fetches one page
' through the YT_Page stored procedure, using YTPage's page size, page index and that count. Del
' and the counts are limited to rows whose C_ComID is the session user.
Imports System.Web
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Configuration
Imports System.Data.Common
Imports System.Data.SqlClient
Imports VelroLor.Comm
Imports VelroLor.Data

Partial Class _UserCenter_ComCouponsList
    Inherits System.Web.UI.Page
    Public ComID As Int32
    ''' <summary>
    ''' Format templates whose {0} placeholder is filled with each row's C_ID.
    ''' </summary>
    Public ShowUrl, DelUrl, EditUrl As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/ComCouponsList.aspx") & "'</script>")
        ComID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))

        Dim Dt As DataTable = DbHelper.ExecuteDataset("Select U_ComMark,U_ComDomain,U_ComDomainStopDate,U_ComDomainMark From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID).Tables(0)
        ' Rows(0) assumes the session user ID matches a User row.
        If Dt.Rows(0)("U_ComMark") = 0 Then
            Dt.Clear()
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & YTGlobal.PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If

        Dim U_ComDomain As String = Dt.Rows(0)("U_ComDomain").ToString
        Dim U_ComDomainStopDate As String = Dt.Rows(0)("U_ComDomainStopDate").ToString
        Dim U_ComDomainMark As String = Dt.Rows(0)("U_ComDomainMark").ToString
        Dt.Clear()

        ' Deletion runs before the links are built; on success Del ends the response with a
        ' redirect, so the rest of Page_Load is skipped.
        If LCase(YTGlobal.ReplaceTitle(Request.QueryString("act"))) = "del" Then
            Del()
        End If


        ShowUrl = YTGlobal.FormatComUrl(U_ComDomain & "," & U_ComDomainStopDate & "," & U_ComDomainMark & ",0,Coupons.aspx?id={0}")
        ' For example, a link ending ComCouponsList.aspx?id=0&act=del becomes ...id={0}&act=del,
        ' ready for String.Format.
        DelUrl = YTGlobal.PageLink("ComCouponsList.aspx?id=0&act=del").Replace("0", "{0}")
        EditUrl = YTGlobal.PageLink("ComCoupons.aspx?id=0").Replace("0", "{0}")

        ' Set here so the pager and bindData's @Counts parameter use the total number of this
        ' shop's coupons.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From " & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons Where C_ComID=" & ComID))
    End Sub


    Public Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Dr As SqlDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", _
                                                             New SqlParameter("@Fieldstr", "C_ID,C_Title,C_StopDate"), _
                                                             New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons]"), _
                                                             New SqlParameter("@Where", "C_ComID=" & ComID), _
                                                             New SqlParameter("@Orderby", " Order By C_ID Desc"), _
                                                             New SqlParameter("@pageSize", YTPage.PageSize), _
                                                             New SqlParameter("@page", YTPage.CurrentPageIndex), _
                                                             New SqlParameter("@Counts", YTPage.RecordCount))
        ' Finally closes the reader even if binding throws.
        Try
            ComCoupons_Repeater.DataSource = Dr
            ComCoupons_Repeater.DataBind()
        Finally
            Dr.Close()
        End Try

    End Sub

    Sub Del()
        Dim RanNumDr As SqlClient.SqlDataReader
        ' ID is a comma-separated list with spaces removed, e.g. "3, 7" becomes "3,7". An empty
        ' list does nothing.
        Dim ID As String = YTGlobal.ReplaceTitle((Replace(Request.QueryString("ID"), " ", "")))
        If ID = "" Then
            Exit Sub
        End If
        Dim ThisList() As String = Split(ID, ",")
        Dim I As Int32 = 0
        For I = 0 To UBound(ThisList)
            ' If any entry gives 0 from Strint, the whole request is dropped silently, e.g. "3,x"
            ' deletes nothing. Otherwise the list is placed directly into the IN clause.
            If YTGlobal.Strint(ThisList(I)) = 0 Then
                ThisList = Nothing
                Exit Sub
            End If
        Next
        ThisList = Nothing

        ' RanNums are read and their files removed before the rows are deleted, because the
        ' numbers can no longer be looked up afterwards.
        RanNumDr = DbHelper.ExecuteReader(CommandType.Text, "Select C_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] Where C_ID in (" & ID & ") And C_ComID=" & ComID)
        Do While RanNumDr.Read()
            YTGlobal.RanNumDelFile(RanNumDr("C_RanNum"))
        Loop
        RanNumDr.Close()
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] Where C_ID in (" & ID & ") And C_ComID=" & ComID)
        Response.Write("<script>alert('删除成功！');location='ComCouponsList.aspx';</script>")
        Response.End()
    End Sub

End Class
