Imports System.Data
Imports System.Data.SqlClient
Imports VelroLor.Comm.Admin
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data


Partial Class Admin_ComAd
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' ID of the ad being edited, taken from the query string. ComID is read from the joined user
    ''' row and used in the redirect back to the list.
    ''' </summary>
    Public ThisID As Integer
    Public ComID As Integer

    Dim Dt As DataTable
    ''' <summary>
    ''' The ad's A_RanNum. It is read on every load, including postbacks, so Button1_Click has it
    ''' when saving.
    ''' </summary>
    Dim R As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim AdminFlag As Integer = 0
        Dim AdminPopedom As String = ",0,"
        Comm.Admin.CheckLogin(AdminFlag, AdminPopedom)
        If Not CheckPermissions("50|51") Then
            Response.Write("您无权管理商铺！")
            Response.End()
        End If
        ThisID = Strint(Request.QueryString("ID"))

        ' Joining User and ComAd gives both the ad and its owning company in one row. No row means
        ' the ID matched nothing.
        Dt = DbHelper.ExecuteDataset("Select U_ID,U_ComName,A_Title,A_RanNum,A_Url,A_Pic From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User],[" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAd] Where U_ID=A_ComID And A_ID=" & ThisID).Tables(0)
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Dt = Nothing
            Response.Write("参数错误！")
            Response.End()
        End If
        R = Dt.Rows(0)("A_RanNum")
        ComID = Dt.Rows(0)("U_ID")
        ' The controls are filled only on the first load, so a postback keeps the values the user
        ' typed.
        If Not Page.IsPostBack Then

            A_Title.Text = Dt.Rows(0)("A_Title")
            A_RanNum.Value = Dt.Rows(0)("A_RanNum")
            A_Url.Text = Dt.Rows(0)("A_Url").ToString
            A_Pic.Value = Dt.Rows(0)("A_Pic").ToString
        End If

        Dt.Dispose()
        Dt = Nothing


    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Dim AdTitle As String = ReplaceTitle(A_Title.Text)
        ' Each failed check writes an error and ends the response, so the updates below run only
        ' when title, link and picture are all present.
        If AdTitle = "" Then ShowErr("请填写广告标题！") : Response.End()
        Dim AdUrl As String = ReplaceTitle(A_Url.Text)
        If AdUrl = "" Then ShowErr("请填写广告链接！") : Response.End()
        ' The picture is resolved through ExtractionPic using the ad's random number. An empty
        ' result is treated as no uploaded image.
        Dim AdPic As String = ExtractionPic(R, ReplaceTitle(A_Pic.Value))
        If AdPic = "" Then ShowErr("请上传图片！") : Response.End()

        ' Every UpFile row under this random number is set to F_DY=0 first. The UpDateFile call
        ' below then runs for the picture that was kept.
        DbHelper.ExecuteNonQuery("UpDate [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum='" & R & "'")
        DbHelper.ExecuteNonQuery("UpDate [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAd] Set A_Title='" & AdTitle & "',A_Url='" & AdUrl & "',A_Pic='" & AdPic & "' Where A_ID=" & ThisID)
        ' The success script is written before UpDateFile runs, and the response ends only after
        ' it.
        Response.Write("<script>alert('修改成功。');location='Admin_ComAdList.aspx?ComID=" & ComID & "';</script>")
        UpDateFile(AdPic, "")
        Response.End()
    End Sub

End Class
