Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web
Imports VelroLor.Comm
Imports VelroLor.Data

Partial Class Admin_ComAbout
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' ThisID is the A_ID of the intro record, taken from the ID query value.
    ''' </summary>
    Public ThisID As Integer
    Public ComID As Integer
    ''' <summary>
    ''' Dt is loaded on every request, including postbacks, so Button1_Click can read A_RanNum and
    ''' U_ID from it.
    ''' </summary>
    Dim Dt As DataTable
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Admin.CheckLogin(0, ",0,")
        If Admin.CheckPermissions("50|51") = False Then
            Response.Write("您无权管理商铺！")
            Response.End()
        End If
        ThisID = YTGlobal.Strint(Request.QueryString("ID"))
        ' The query joins users to intros on U_ID=A_ComID. No row means either no such A_ID or no
        ' matching user.
        Dt = DbHelper.ExecuteDataset("Select U_ID,U_ComName,A_Title,A_RanNum,A_Text From [" & ConfigurationManager.AppSettings("TablePrefix") & "User],[" & ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] Where U_ID=A_ComID And A_ID=" & ThisID).Tables(0)
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Dt = Nothing
            Response.Write("参数错误！")
            Response.End()
            Exit Sub
        End If
        ' The form is filled only on first load, and Dt is released there. On postback Dt stays
        ' alive for the click handler.
        If IsPostBack = False Then
            A_RanNum.Value = Dt.Rows(0)("A_RanNum")
            Navigation.Text = Dt.Rows(0)("U_ComName")
            A_Title.Text = Dt.Rows(0)("A_Title")
            ' ToString turns a null text value into an empty box.
            A_Text.Text = Dt.Rows(0)("A_Text").ToString
            Dt.Dispose()
            Dt = Nothing
        End If
    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Title As String = YTGlobal.ReplaceTitle(A_Title.Text)
        If Title = "" Then
            Dt.Dispose()
            Dt = Nothing
            YTGlobal.ShowErr("请填写商铺介绍标题！")
            Response.End()
        End If
        ' UBB markup is converted to HTML, then single quotes are doubled for the SQL literal. The
        ' empty check runs after this conversion.
        Dim C As String = Ubb.ubb2html(A_Text.Text).ToString.Replace("'", "''")
        If C = "" Then
            Dt.Dispose()
            Dt = Nothing
            YTGlobal.ShowErr("请填写商铺介绍内容！")
            Response.End()
        End If
        ' Uploads tied to this intro's A_RanNum have F_DY reset to 0 first. UpDateFile below then
        ' handles the pictures found in the new content.
        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum='" & Dt.Rows(0)("A_RanNum") & "'")
        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] Set A_Title='" & Title & "',A_Text='" & C & "' Where A_ID=" & ThisID)
        '转移附件
        Response.Write("<script>alert('修改成功。');location='Admin_ComAboutList.aspx?ComID=" & Dt.Rows(0)("U_ID") & "';</script>")
        ' The comma-separated picture list from ExtractionPic is turned into a pipe-separated one
        ' before it is passed to UpDateFile.
        YTGlobal.UpDateFile(YTGlobal.ExtractionPic(Dt.Rows(0)("A_RanNum"), C).Replace(",", "|"), "")
        Dt.Dispose()
        Dt = Nothing
        Response.End()
    End Sub
End Class
