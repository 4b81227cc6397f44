Imports System
Imports System.Data
Imports System.Configuration
Imports VelroLor.Data
Imports VelroLor.Comm

Partial Public Class _UserCenter_ComNews
    Inherits System.Web.UI.Page
    Public ThisID As Integer
    Public ComID As Integer
    Dim Dt As DataTable
    ''' <summary>
    ''' Runs on every request, postbacks included. It enforces login, turns away users whose
    ''' U_ComMark is 0, and fills the form only on the first request. Response.End stops the page
    ''' before anything else runs when the user has no shop.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/ComNews.aspx") & "'</script>")
        ComID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        If DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & YTGlobal.PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If
        ' ThisID is re-read from the query string on every load, so Button1_Click sees the same ID
        ' the form was loaded with; 0 means a new item.
        ThisID = YTGlobal.Strint(Request.QueryString("ID"))
        If IsPostBack = False Then
            If ThisID > 0 Then
                ' Filtering on both N_ID and N_ComID means an ID belonging to another user returns
                ' no row. ThisID is then reset to 0, so the page behaves as a new item.
                Dt = DbHelper.ExecuteDataset("Select N_Title,N_RanNum,N_ComCategoryID,N_Text,N_PreviewPic From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Where N_ID=" & ThisID & " And N_ComID=" & ComID).Tables(0)
                If Dt.Rows.Count > 0 Then
                    N_Title.Text = Dt.Rows(0)("N_Title")
                    N_RanNum.Value = Dt.Rows(0)("N_RanNum")
                    N_ComCategoryID.Value = Dt.Rows(0)("N_ComCategoryID")
                    N_Text.Text = Dt.Rows(0)("N_Text").ToString
                    N_PreviewPic.Value = Dt.Rows(0)("N_PreviewPic").ToString
                Else
                    ThisID = 0
                End If
                Dt.Dispose()
                Dt = Nothing
            End If
            If ThisID = 0 Then
                ' Only new items get a fresh random number. It lives in the hidden field and ties
                ' the item to its uploaded files through RanNum.
                N_RanNum.Value = YTGlobal.GetRanNum()
            End If
        End If
    End Sub
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Dim Str As String, Title As String, PreviewPic As String, RanNum As String, ComCategorypath As String, pid As Integer
        Dim NComCategoryID As Integer, SQLStr As String, DT As DataTable, ToTids As Integer, RootID As Integer
        ' When editing, RanNum comes from the database row and not from the form. An ID not owned
        ' by ComID makes ExecuteScalar return nothing, and the appended "" turns that into an
        ' empty RanNum.
        If ThisID > 0 Then
            RanNum = DbHelper.ExecuteScalar(1, "Select N_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Where N_ID=" & ThisID & " And N_ComID=" & ComID) & ""
        Else
            RanNum = N_RanNum.Value.Replace("'", "''")
        End If
        ' An empty RanNum ends the request. This covers an edit of a row this user doesn't own,
        ' which is why the UPDATE below can filter on N_ID alone.
        If RanNum = "" Then
            YTGlobal.ShowErr("非法提交！")
            Response.End()
        End If

        Title = YTGlobal.ReplaceTitle(N_Title.Text)
        If Title = "" Then
            YTGlobal.ShowErr("请填写新闻标题！")
            Response.End()
        End If

        pid = YTGlobal.Strint(N_ComCategoryID.Value)
        ComCategorypath = ""
        Dim Sort As String = ""
        ' pid is tested right after CheckPID, so a category of 0 or anything CheckPID leaves as 0
        ' is rejected.
        YTGlobal.CheckPID(ComID, pid, ComCategorypath, ToTids, Sort, RootID, 1)
        If pid = 0 Then
            YTGlobal.ShowErr("请选择新闻分类！")
            Response.End()
        End If

        ' The text is converted from UBB to HTML before the empty check, and single quotes are
        ' doubled so the text can sit inside a SQL literal.
        Str = Ubb.ubb2html(N_Text.Text).ToString.Replace("'", "''")
        If Str = "" Then
            YTGlobal.ShowErr("请填写新闻内容！")
            Response.End()
        End If

        PreviewPic = YTGlobal.ExtractionPic(RanNum, YTGlobal.ReplaceTitle(N_PreviewPic.Value))
        If ThisID = 0 Then
            SQLStr = "Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] (N_Title,N_RanNum,N_ComCategoryID,N_ComCategoryPath,N_Text,N_ComID,N_PreviewPic) values ('" & Title & "','" & RanNum & "'," & pid & ",'" & ComCategorypath & "','" & Str & "'," & ComID & ",'" & PreviewPic & "')"
            DbHelper.ExecuteNonQuery(SQLStr)
            Response.Write("<script>alert('添加成功。');location='" & YTGlobal.PageLink("ComNews.aspx") & "';</script>")
        Else
            ' On edit, F_DY is first set to 0 for every file sharing this RanNum. The UpDateFile
            ' call at the end then receives the pictures still found in the saved text and
            ' preview.
            SQLStr = "UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum='" & RanNum & "'"
            DbHelper.ExecuteNonQuery(SQLStr)

            SQLStr = "UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Set N_Title='" & Title & "',N_ComCategoryID=" & pid & ",N_ComCategoryPath='" & ComCategorypath & "',N_Text='" & Str & "',N_PreviewPic='" & PreviewPic & "' Where N_ID=" & ThisID
            DbHelper.ExecuteNonQuery(SQLStr)

            Response.Write("<script>alert('修改成功。');location='" & YTGlobal.PageLink("ComNewsList.aspx") & "';</script>")
        End If

        ' Runs for both insert and update. ExtractionPic returns a comma-separated list, which is
        ' turned into a pipe-separated one, for example "a.jpg,b.jpg" becomes "a.jpg|b.jpg".
        YTGlobal.UpDateFile(YTGlobal.ExtractionPic(RanNum, Str & PreviewPic).Replace(",", "|"), "")

        Response.End()
    End Sub
End Class
