' Edits one company photo record picked by the ID query value. Page_Load checks login and
' permissions, then joins the photo row with its owning User row. It keeps the photo's P_RanNum
' value and the owner's U_ID, and fills the form only on the first load so that posted edits are
' not overwritten. Button1_Click checks title, category, text and picture in that order and ends
' the response at the first failure. It then updates the upload rows and the photo row, and
' redirects to the list for the same company.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Public Class Admin_ComPhotos
    Inherits System.Web.UI.Page
    Public ThisID, ComID As Integer
    Private Dt As DataTable
    Private R As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Comm.Admin.CheckLogin()
        If Not Comm.Admin.CheckPermissions("50|51") Then
            Response.Write("您无权管理商铺！")
            Response.End()
        End If
        ThisID = Comm.YTGlobal.Strint(Request.QueryString("ID"))
        ' Because of the join, a photo whose owner row is missing returns no rows and is treated
        ' the same as a bad or zero ID.
        Dt = Data.DbHelper.ExecuteDataset("Select U_ID,U_ComName,P_Title,P_RanNum,P_ComCategoryID,P_Text,P_Pic From [" & ConfigurationManager.AppSettings("TablePrefix") & "User],[" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where U_ID=P_ComID And P_ID=" & ThisID).Tables(0)
        If Dt.Rows.Count = 0 Then
            Dt.Dispose() : Dt = Nothing
            Response.Write("参数错误！")
            Response.End()
        End If
        ' R and ComID are read on every request, postbacks included, because Button1_Click needs
        ' them after this table is disposed.
        R = Dt.Rows(0)("P_RanNum")
        ComID = Dt.Rows(0)("U_ID")
        If Not IsPostBack Then
            P_Title.Text = Dt.Rows(0)("P_Title")
            P_RanNum.Value = Dt.Rows(0)("P_RanNum")
            P_ComCategoryID.Value = Dt.Rows(0)("P_ComCategoryID")
            P_Text.Text = Dt.Rows(0)("P_Text").ToString
            P_Pic.Value = Dt.Rows(0)("P_Pic").ToString
        End If
        Dt.Dispose() : Dt = Nothing
    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Dim MyText, MyTitle, MyPic As String, MyCID As Integer
        Dim JsArr, FClass As String, TNum, FDepth As Integer
        MyTitle = Comm.YTGlobal.ReplaceTitle(P_Title.Text)
        If MyTitle = "" Then
            Comm.YTGlobal.ShowErr("请填写新闻标题！")
            Response.End()
        End If
        MyCID = Comm.YTGlobal.Strint(P_ComCategoryID.Value)
        JsArr = "" : FClass = ""
        Comm.YTGlobal.CheckPID(ComID, MyCID, JsArr, FDepth, FClass, TNum, 3)
        If MyCID = 0 Then
            Comm.YTGlobal.ShowErr("请选择新闻分类！")
            Response.End()
        End If
        MyText = Comm.YTGlobal.ReplaceText(P_Text.Text)
        If MyText = "" Then
            Comm.YTGlobal.ShowErr("请填写新闻内容！")
            Response.End()
        End If
        MyPic = Comm.YTGlobal.ExtractionPic(R, Comm.YTGlobal.ReplaceTitle(P_Pic.Value))
        If MyPic = "" Then
            Comm.YTGlobal.ShowErr("请上传图片！")
            Response.End()
        End If

        ' Upload rows that share this record's random number have F_DY cleared before the photo
        ' row is updated. The two statements run separately, so if the second fails the first
        ' stays applied.
        Data.DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum='" & QuoteText(R) & "'")
        Data.DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Set P_Title='" & QuoteText(MyTitle) & "',P_ComCategoryID=" & MyCID & ",P_ComCategoryPath='" & QuoteText(JsArr) & "',P_Text='" & QuoteText(MyText) & "',P_Pic='" & QuoteText(MyPic) & "' Where P_ID=" & ThisID)
        Response.Write("<script>alert('修改成功。');location='Admin_ComPhotosList.aspx?ComID=" & ComID & "';</script>")
        Comm.YTGlobal.UpDateFile(MyPic, "")
        Response.End()
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a SQL string literal, and turns
    ''' Nothing into an empty string. Example: O'Neil becomes O''Neil.
    ''' </summary>
    Private Shared Function QuoteText(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Return Value.Replace("'", "''")
    End Function
End Class
