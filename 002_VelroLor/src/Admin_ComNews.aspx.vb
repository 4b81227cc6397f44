Imports VelroLor.Data
Imports VelroLor.Comm
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Data

Partial Class Admin_ComNews
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Edits one shop news item chosen by the ID query value. Page_Load checks access, loads the
    ''' item joined to its owning user, keeps the stored random number in R and the owner in ComID,
    ''' and fills the form only on the first request. Button1_Click then validates the posted
    ''' fields, rewrites the row and re-marks the item's uploads. Both handlers share ThisID, ComID
    ''' and R, so Page_Load must run before the click handler.
    ''' </summary>
    Public ThisID, ComID As Integer
    Dim Dt As DataTable
    Dim R As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Admin.CheckLogin() '检查登陆
        If Not Admin.CheckPermissions("50|51") Then '检查管理权限
            Response.Write("您无权管理商铺！")
            Response.End()
        End If
        ThisID = YTGlobal.Strint(Request.QueryString("ID"))
        Dt = DbHelper.ExecuteDataset("Select U_ID,U_ComName,N_Title,N_RanNum,N_ComCategoryID,N_Text,N_PreviewPic,N_Tj From [" & ConfigurationManager.AppSettings("TablePrefix") & "User],[" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Where U_ID=N_ComID And N_ID=" & ThisID).Tables(0)
        ' No row means the ID matched no news item with a matching user, and Response.End stops
        ' the request so the Rows(0) reads below never run.
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Dt = Nothing
            Response.Write("参数错误！")
            Response.End()
        End If
        R = Dt.Rows(0)("N_RanNum")
        ComID = Dt.Rows(0)("U_ID")
        Navigation.Text = "<a href=""Admin_ComNewsList.aspx?ComID=" & ComID & """>" & Dt.Rows(0)("U_ComName") & "</a>"
        ' Filling the controls only on the first request keeps the values a user posted back from
        ' being overwritten before Button1_Click reads them.
        If Not IsPostBack Then
            N_Title.Text = Dt.Rows(0)("N_Title")
            N_RanNum.Value = Dt.Rows(0)("N_RanNum")
            N_ComCategoryID.Value = Dt.Rows(0)("N_ComCategoryID")
            N_Text.Text = Dt.Rows(0)("N_Text").ToString()
            N_PreviewPic.Value = Dt.Rows(0)("N_PreviewPic").ToString()
            If Dt.Rows(0)("N_Tj") = 1 Then N_Tj.Checked = True
        End If
        Dt.Dispose()
        Dt = Nothing
    End Sub
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' The local R shadows the field, so below R is the converted news text and Me.R is the
        ' stored random number set in Page_Load.
        Dim T, R, RR, AttachFile As String
        Dim ID, PID, P As Integer
        T = ReplaceTitle(N_Title.Text)
        If T = "" Then
            ShowErr("请填写新闻标题！")
            Response.End()
        End If
        PID = YTGlobal.Strint(N_ComCategoryID.Value)
        Dim PName As String = ""
        Dim PStr As String = ""
        CheckPID(ComID, PID, PStr, P, PName, ID, 1)
        If PID = 0 Then
            ShowErr("请选择新闻分类！")
            Response.End()
        End If
        ' Single quotes are doubled here, once, because R is placed straight into the UPDATE
        ' literal below without further escaping.
        R = Ubb.Ubb2html(N_Text.Text).ToString().Replace("'", "''")
        If R = "" Then
            ShowErr("请填写新闻内容！")
            Response.End()
        End If
        If N_Tj.Checked Then
            RR = 1
        Else
            RR = 0
        End If
        AttachFile = ExtractionPic(Me.R, ReplaceTitle(N_PreviewPic.Value))
        ' Clears F_DY on every upload row carrying this item's random number, before UpDateFile is
        ' handed the pictures found in the new text and preview.
        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum='" & Me.R.Replace("'", "''") & "'")
        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Set N_Tj=" & RR & ",N_Title='" & T.Replace("'", "''") & "',N_ComCategoryID=" & PID & ",N_ComCategoryPath='" & PStr.Replace("'", "''") & "',N_Text='" & R & "',N_PreviewPic='" & AttachFile.Replace("'", "''") & "' Where N_ID=" & ThisID)
        Response.Write("<script>alert('修改成功。');location='Admin_ComNewsList.aspx?ComID=" & ComID & "';</script>")
        UpDateFile(YTGlobal.ExtractionPic(Me.R, R & AttachFile).Replace(",", "|"), "")
        Response.End()
    End Sub
End Class
