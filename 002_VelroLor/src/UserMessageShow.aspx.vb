' Shows one message to the signed-in user and records that the user has read it. The message is
' found by the ID query value. It is readable only when it is addressed to the user or to
' recipient 1. The fields the markup shows are filled from that row, and the sender label depends
' on M_Type and M_SUserID.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Configuration
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data
Partial Class _UserCenter_UserMessageShow
    Inherits System.Web.UI.Page
    Public M_UserName As String
    Public M_Title As String
    Public M_Text As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=UserCenter/UserMessageShow.aspx'</script>")
        Dim UserID As Integer = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        Dim ID As Integer = Strint(Request.QueryString("ID"))
        ' Strint gives the numeric ID used in the SQL text.
        Dim rdoRead As DataTable = DbHelper.ExecuteDataset("Select M_Title,M_Text,M_Type,M_SUserID,M_Mark From [" & ConfigurationManager.AppSettings("TablePrefix") & "Message] Where (M_RUserID=" & UserID & " Or M_RUserID=1) And M_ID=" & ID).Tables(0)
        If rdoRead.Rows.Count = 0 Then
            rdoRead.Dispose()
            ShowErr("参数错误！")
            Response.End()
        End If
        M_Title = rdoRead.Rows(0)("M_Title")
        M_Text = rdoRead.Rows(0)("M_Text")
        ' M_Mark holds reader IDs between commas. Example: with M_Mark ",5," and UserID 9, ",9,"
        ' is not found, so the update makes it ",5,9,".
        If InStr(rdoRead.Rows(0)("M_Mark").ToString(), "," & UserID & ",") = 0 Then
            ' The Not Like condition repeats the check in SQL, so the ID is only appended when the
            ' stored value still lacks it.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Message] Set M_Mark = IsNull(M_Mark,'') + '" & UserID & ",' Where M_ID=" & ID & " And IsNull(M_Mark,'') Not Like '%," & UserID & ",%'")
        End If
        If rdoRead.Rows(0)("M_Type") = 1 Then
            ' Senders with ID 1 or lower get a fixed guest label instead of a name lookup.
            If rdoRead.Rows(0)("M_SUserID") > 1 Then
                M_UserName = Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select U_UserName From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & rdoRead.Rows(0)("M_SUserID")))
            Else
                M_UserName = "游客"
            End If
        Else
            ' Any type other than 1 shows a red system label.
            M_UserName = "<font color=red>系统短信</font>"
        End If
        rdoRead.Dispose()
    End Sub
End Class
