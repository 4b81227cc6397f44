Imports System.Data.SqlClient
Imports System.Data
Imports System.Configuration
Imports VelroLor.Data
Imports System.Web.UI.WebControls
Imports VelroLor.Comm
Imports System.Drawing

Partial Class _UserCenter_ComAd
    Inherits System.Web.UI.Page
#Region " Web 窗体设计器生成的代码 "
    ''' <summary>
    ''' Adds or edits one shop ad on a single form, with the ID query string choosing edit mode. On
    ''' first load the form is filled from a row matching both ID and ComID. If no row matches, the
    ''' page falls back to add mode with a new random number in the hidden field. Button1_Click
    ''' validates the title, link and picture, inserts or updates the row, calls UpDateFile and ends
    ''' the response. ThisID is read again from the query string on every request, so the click
    ''' handler sees the same mode.
    ''' </summary>
    Public ThisID, ComID As Integer
    Private Dt As DataTable
    '代码编写
    Sub Page_Load(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/ComAd.aspx") + "'</script>")
        ComID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        If DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & YTGlobal.PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If

        ThisID = YTGlobal.Strint(Request.QueryString("ID"))
        If IsPostBack = False Then
            If ThisID > 0 Then
                Dt = DbHelper.ExecuteDataset("Select A_Title,A_RanNum,A_Url,A_Pic From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAd] Where A_ID=" & ThisID & " And A_ComID=" & ComID).Tables(0)
                If Dt.Rows.Count > 0 Then
                    A_Title.Text = Dt.Rows(0)("A_Title")
                    A_RanNum.Value = Dt.Rows(0)("A_RanNum")
                    A_Url.Text = Dt.Rows(0)("A_Url").ToString
                    A_Pic.Value = Dt.Rows(0)("A_Pic").ToString
                Else
                    ' An ID that is missing or belongs to another user is treated as add mode for
                    ' the form.
                    ThisID = 0
                End If
                Dt.Dispose()
                Dt = Nothing
            End If
            If ThisID = 0 Then
                A_RanNum.Value = YTGlobal.GetRanNum()
            End If
        End If
    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim A_Title, A_Url, A_Pic, A_RanNum As String
        ' In edit mode the random number comes from the database and the hidden field is ignored.
        ' Because the query also filters on ComID, another user's ID returns no row. The `& ""`
        ' then turns that into an empty string, which the check below rejects.
        If ThisID > 0 Then
            A_RanNum = DbHelper.ExecuteScalar(CommandType.Text, "Select A_RanNum From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAd] Where A_ID=" & ThisID & " And A_ComID=" & ComID) & ""
        Else
            A_RanNum = Me.A_RanNum.Value
        End If
        If A_RanNum = "" Then
            YTGlobal.ShowErr("非法提交！")
            Response.End()
        End If
        A_Title = YTGlobal.ReplaceTitle(Me.A_Title.Text)
        If A_Title = "" Then
            YTGlobal.ShowErr("请填写广告标题！")
            Response.End()
        End If
        A_Url = YTGlobal.ReplaceTitle(Me.A_Url.Text)
        If A_Url = "" Then
            YTGlobal.ShowErr("请填写广告链接！")
            Response.End()
        End If
        ' ExtractionPic is given the ad's random number and the submitted picture value. An empty
        ' result means no picture and stops the save.
        A_Pic = YTGlobal.ExtractionPic(A_RanNum, YTGlobal.ReplaceTitle(Me.A_Pic.Value))
        If A_Pic = "" Then
            YTGlobal.ShowErr("请上传图片！")
            Response.End()
        End If
        If ThisID = 0 Then
            DbHelper.ExecuteNonQuery("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "ComAd] (A_Title,A_RanNum,A_Url,A_ComID,A_Pic) values ('" & A_Title.Replace("'", "''") & "','" & A_RanNum.Replace("'", "''") & "','" & A_Url.Replace("'", "''") & "'," & ComID & ",'" & A_Pic.Replace("'", "''") & "')")
            Response.Write("<script>alert('添加成功。');location='" & YTGlobal.PageLink("ComAd.aspx") & "';</script>")
        Else
            ' Before the update, F_DY is set to 0 on every UpFile row that shares this ad's random
            ' number.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum='" & A_RanNum.Replace("'", "''") & "'")
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComAd] Set A_Title='" & A_Title.Replace("'", "''") & "',A_Url='" & A_Url.Replace("'", "''") & "',A_Pic='" & A_Pic.Replace("'", "''") & "' Where A_ID=" & ThisID)
            Response.Write("<script>alert('修改成功。');location='" & YTGlobal.PageLink("ComAdList.aspx") & "';</script>")
        End If
        ' Both branches reach this point, so UpDateFile runs after either an insert or an update.
        ' The response then ends.
        YTGlobal.UpDateFile(A_Pic, "")
        Response.End()
    End Sub

#End Region

End Class
