Imports System.Data
Imports System.Web.HttpContext
Imports System.Configuration.ConfigurationManager
Imports System.Data.SqlClient
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class _CommentsSave
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strText As String, strSql As String, ID As Integer, Mark As Integer, T As Integer
        Dim Dt As DataTable
        ' The charset is set before anything is written, so the short status messages below are
        ' sent as gb2312.
        Response.Charset = "gb2312"
        strText = YTGlobal.ReplaceText(Request.Form("Text"))
        ' Empty text is rejected before the post check, captcha and login checks run.
        If strText = "" Then Response.Write("请填写内容。") : Exit Sub
        YTGlobal.ChkPost()
        YTGlobal.CheckCode() '检测验证码

        ID = YTGlobal.Strint(Request.QueryString("ID")) '要评论的ID
        T = YTGlobal.Strint(Request.QueryString("T")) '要评论的类型
        YTGlobal.CheckLogin("请先登陆！")
        Dim UserID As Integer = YTGlobal.Strint(Current.Session(AppSettings("CacheName") & "_UserID"))

        ' T 0 means an info item, which must have I_Mark=1 and a stop date not before today. Any
        ' other T is forced to 1, a news item. T later picks settings and is stored in C_Type.
        If T = 0 Then
            strSql = "Select I_ID From [" & AppSettings("TablePrefix") & "Info] Where I_Mark=1 And I_StopDate>='" & Today & "' And I_ID=" & ID '信息
            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, strSql)) = 0 Then Response.Write("参数错误。") : Exit Sub
            ' Webset entry 45 (info) or 46 (news) decides whether comments go live at once. Any
            ' non-zero value becomes Mark 1, and 0 leaves the comment awaiting review.
            Mark = YTGlobal.Strint(YTGlobal.GetCache("webset")(45))
        Else
            T = 1
            strSql = "Select N_ID From [" & AppSettings("TablePrefix") & "News] Where N_ID=" & ID '资讯
            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, strSql)) = 0 Then Response.Write("参数错误。") : Exit Sub
            Mark = YTGlobal.Strint(YTGlobal.GetCache("webset")(46))
        End If

        If Mark <> 0 Then Mark = 1

        ' Only this user's latest comment on the same item and type is checked for the posting
        ' interval.
        strSql = "Select Top 1 C_Date From [" & AppSettings("TablePrefix") & "Comments] Where C_Type=" & T & " And C_UserID=" & UserID & " And C_Adid=" & ID & " Order By C_Date Desc"
        Dt = DbHelper.ExecuteDataset(strSql).Tables(0)
        If Dt.Rows.Count > 0 Then
            Dim t1 As Long = DateDiff("s", Dt.Rows(0).Item("C_Date"), Now)
            ' The minimum gap in seconds is webset entry 47 for info and 48 for news. For example,
            ' with 60 and a last comment 30 seconds ago, the post is refused.
            If t1 < YTGlobal.Strint(YTGlobal.GetCache("webset")(47 + T)) Then '发布时间间隔
                Dt.Dispose()
                Dt = Nothing
                Response.Write("评论时间间隔为" & YTGlobal.Strint(YTGlobal.GetCache("webset")(47 + T)) & "秒，请稍候再评论！")
                Response.End()
            End If
        End If
        Dt.Dispose()
        Dt = Nothing

        ' The text and IP go in as parameters. ID, UserID, T and Mark are integers built into the
        ' SQL text.
        strSql = "Insert Into [" & AppSettings("TablePrefix") & "Comments] (C_Adid,C_UserID,C_Text,C_IP,C_Type,C_Mark) values (" & ID & "," & UserID & ",@Text,@IP," & T & "," & Mark & ")"
        Dim parm As SqlParameter() = { _
                   New SqlParameter("@Text", strText), _
                   New SqlParameter("@IP", YTGlobal.getIP)}
        ' The insert runs through ExecuteReader, and the reader is closed straight away.
        Dim dr As SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, strSql, parm)
        dr.Close()
        If Mark = 1 Then
            Response.Write("恭喜您，提交成功!")
        Else
            Response.Write("恭喜您，提交成功！请等待管理员审核...")
        End If
    End Sub
End Class
