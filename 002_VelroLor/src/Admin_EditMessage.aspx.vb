Imports System.Data.SqlClient
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Comm.Admin
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data

Partial Class Admin_EditMessage
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' ThisID is reassigned from the query string on every load, postbacks included, because
    ''' Button1_Click runs after Page_Load and uses it to choose the row to update.
    ''' </summary>
    Dim ThisID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim AdminPermissions As Integer = 0 : Dim AdminPath As String = ",0,"
        Admin.CheckLogin(AdminPermissions, AdminPath)

        ' The permission check comes before anything is read, and Response.End stops the request,
        ' so a refused admin reaches neither the load code nor the button handler.
        If CheckPermissions("43") = False Then
            Response.Write("您无权编辑短信！")
            Response.End()
        End If

        ThisID = Strint(Request.QueryString("ID"))

        If Not IsPostBack Then

            Dim dr As SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, "Select M_Title,M_Text From [" & ConfigurationManager.AppSettings("TablePrefix") & "Message] Where M_ID=" & ThisID)
            ' An ID that matches no row ends the request here, so the dr.Read below always has a
            ' row to read.
            If dr.HasRows = False Then
                Response.Write("参数错误！")
                Response.End()
            End If
            dr.Read()

            M_Title.Text = dr("M_Title")
            ' The stored text is HtmlDecoded so the text box shows the characters instead of their
            ' entities.
            M_Text.Text = Server.HtmlDecode(dr("M_Text"))

            dr.Close()

        End If
    End Sub
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Dim ThisTitle As String = ReplaceTitle(M_Title.Text)
        ' Removing every "<br />" before the empty check means text made only of line breaks
        ' counts as empty and is rejected.
        Dim ThisText As String = Replace(ReplaceText(M_Text.Text), "<br />", "")
        If ThisText = "" Or ThisTitle = "" Then
            Response.Write("<script>alert('非法提交');history.go(-1);</script>") : Response.End()
        End If

        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Message] Set M_Title='" & ThisTitle & "',M_Text='" & ThisText & "' Where M_ID=" & ThisID)

        ' After the update the alert sends the browser back to the message list page.
        Response.Write("<script>alert('编辑成功！');location='Admin_MessageList.aspx';</script>") : Response.End()

    End Sub

End Class
