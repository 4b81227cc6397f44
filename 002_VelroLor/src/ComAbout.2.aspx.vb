Imports VelroLor.Comm
Imports VelroLor.Data
Partial Class _UserCenter_ComAbout
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' ThisID is the ComAbout record being edited, with 0 meaning a new entry, and ComID is the
    ''' logged-in user's ID. Both are recomputed in Page_Load on every request, including postbacks,
    ''' and Button1_Click relies on that because it runs after Load.
    ''' </summary>
    Public ThisID, ComID As Integer
    Private Dt As DataTable
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '检查登陆，未登陆则谈登陆窗口
        YTGlobal.CheckLogin("<script>location='" & Configuration.ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/ComAbout.aspx") & "'</script>")
        ' The session key is the CacheName app setting followed by "_UserID".
        ComID = YTGlobal.Strint(Session(Configuration.ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        '检查申请状态，未开通提醒开通
        If DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID) = 0 Then
            ' This runs when the user's U_ComMark is 0. The user gets an alert to open a shop
            ' first and is sent to ComEdit.aspx, and Response.End stops the page so the click
            ' handler never runs.
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & YTGlobal.PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If
        ' ID is read from the query string on every request, so on postback it comes from the URL
        ' again, not from the value left by the previous render.
        ThisID = YTGlobal.Strint(Request.QueryString("ID"))
        If Not IsPostBack Then
            If ThisID > 0 Then
                ' Filtering on A_ComID as well as A_ID means an ID owned by another user returns
                ' no rows.
                Dt = DbHelper.ExecuteDataset("Select A_Title,A_RanNum,A_Text From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] Where A_ID=" & ThisID & " And A_ComID=" & ComID).Tables(0)
                If Dt.Rows.Count > 0 Then
                    A_Title.Text = Dt.Rows(0)("A_Title")
                    A_RanNum.Value = Dt.Rows(0)("A_RanNum")
                    A_Text.Text = Dt.Rows(0)("A_Text").ToString
                Else
                    ' This drops back to add mode for the current render only. On postback ThisID
                    ' is read from the query string again.
                    ThisID = 0
                End If
                Dt.Dispose()
                Dt = Nothing
            End If
            If ThisID = 0 Then
                ' New entries get a fresh random number, kept in the hidden field, which ties
                ' uploaded files to this entry.
                A_RanNum.Value = YTGlobal.GetRanNum()
            End If
        End If
    End Sub
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim A_Text, A_Title, RanNum As String
        If ThisID > 0 Then
            ' An edit uses the stored A_RanNum, not the hidden field. If there is no matching row
            ' for this user, the result is empty, because & "" turns Nothing into "".
            RanNum = (DbHelper.ExecuteScalar(CommandType.Text, "Select A_RanNum From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] Where A_ID=" & ThisID & " And A_ComID=" & ComID)) & ""
        Else
            RanNum = A_RanNum.Value
        End If
        ' An empty random number, either from the hidden field or from the lookup above, is
        ' rejected as an illegal submission.
        If RanNum = "" Then
            YTGlobal.ShowErr("非法提交！")
            Response.End()
        End If
        A_Title = YTGlobal.ReplaceTitle(Me.A_Title.Text)
        If A_Title = "" Then
            YTGlobal.ShowErr("请填写商铺介绍标题！")
            Response.End()
        End If
        ' UBB markup is converted to HTML, and single quotes are doubled so the text can sit
        ' inside an SQL string literal.
        A_Text = (Ubb.ubb2html(Me.A_Text.Text)).ToString.Replace("'", "''")
        If A_Text = "" Then
            YTGlobal.ShowErr("请填写商铺介绍内容！")
            Response.End()
        End If
        If ThisID = 0 Then
            DbHelper.ExecuteNonQuery("Insert Into [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] (A_Title,A_RanNum,A_Text,A_ComID) values ('" & A_Title & "','" & Replace(RanNum, "'", "''") & "','" & A_Text & "'," & ComID & ")")
            Response.Write("<script>alert('添加成功。');location='" & YTGlobal.PageLink("ComAbout.aspx") & "';</script>")
        Else
            ' Before the update, F_DY is reset to 0 for every UpFile row with this random number.
            ' The shared call after the If then handles the pictures found in the new text.
            DbHelper.ExecuteNonQuery("UpDate [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum='" & Replace(RanNum, "'", "''") & "'")
            DbHelper.ExecuteNonQuery("UpDate [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] Set A_Title='" & A_Title & "',A_Text='" & A_Text & "' Where A_ID=" & ThisID)
            Response.Write("<script>alert('修改成功。');location='" & YTGlobal.PageLink("ComAboutList.aspx") & "';</script>")
        End If
        ' This runs after both the insert and the update branches. ExtractionPic's comma-separated
        ' result is turned into a pipe-separated list for UpDateFile.
        YTGlobal.UpDateFile(YTGlobal.ExtractionPic(RanNum, A_Text).Replace(",", "|"), "")
        Response.End()
    End Sub

End Class
