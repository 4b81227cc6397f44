Imports System.Data.SqlClient
Imports System.Data
Imports System.Configuration
Imports VelroLor.Data
Imports System.Web.UI.WebControls
Imports VelroLor.Comm

Partial Class _UserCenter_ComBackgroundPic
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Changes the shop background picture of the logged-in user. Page_Load reads the user row into
    ''' Dt on every request, checks the shop flag, and on first load copies U_RanNum into the hidden
    ''' field. On postback Page_Load runs before Button1_Click, so the click handler reads the
    ''' stored picture from Dt.
    ''' </summary>
    Dim ComID As Integer
    Dim Dt As DataTable
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/ComBackgroundPic.aspx") + "'</script>")
        ComID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))

        Dt = DbHelper.ExecuteDataset("Select U_ComMark,U_ComBackgroundPic,U_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID).Tables(0)
        ' Rows(0) is read without checking the row count, so it expects a user row for ComID.
        If Dt.Rows(0)("U_ComMark") = 0 Then
            Dt.Clear()
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & YTGlobal.PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If
        If Not IsPostBack Then
            rannum.Value = Dt.Rows(0)("U_RanNum")
            ' Dt is cleared only on the first load. On postback its row must survive for
            ' Button1_Click.
            Dt.Clear()
        End If
    End Sub
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim U_ComBackgroundPic As String = YTGlobal.ReplaceTitle(headpic.Value)
        ' The picture is saved only when it is non-empty and differs from the stored one.
        ' UpDateFile gets the new path and then the old one before the row is updated.
        If U_ComBackgroundPic <> "" AndAlso U_ComBackgroundPic <> Dt.Rows(0)("U_ComBackgroundPic").ToString Then
            YTGlobal.UpDateFile(U_ComBackgroundPic, Dt.Rows(0)("U_ComBackgroundPic").ToString)
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComBackgroundPic='" & U_ComBackgroundPic.Replace("'", "''") & "' Where U_ID=" & ComID)
        End If
        Dt.Clear()
        Response.Write("<script>alert('修改成功！');location='ComBackgroundPic.aspx';</script>")
        Response.End()
    End Sub
End Class
