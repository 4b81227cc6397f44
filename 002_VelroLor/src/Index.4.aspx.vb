Imports System.Data
Imports System.Web.UI
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Configuration

Partial Public Class _UserCenter_Index
    Inherits System.Web.UI.Page
    Public TF As New Template
    Public UserFace, AuthEmailPic, AuthMobilePic, AuthRealNamePic, ComUrlStr As String
    Public UserVirtual, AuthEmail, AuthMobile, AuthRealName, UserID, ComMark, InfoCount, NoMarkInfoCount, InfoCommentsCount, NoMarkInfoCommentsCount, MessageCount, OnMarkMessageCount, NewsMessageCount, OnMarkNewsMessageCount, NewsCommentsCount, NoMarkNewsCommentsCount As Integer
    ''' <summary>
    ''' Page_Load must run the login check first, because every query after it is keyed on the
    ''' session user ID.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' CheckLogin gets a script that sends the browser to login.aspx under the WebPath setting,
        ' with PageLink("UserCenter/") passed as the Page parameter.
        CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/") & "'</script>")
        ' The session key is the CacheName setting plus "_UserID", so it must match the key used
        ' when the user signs in.
        UserID = Strint(Session(ConfigurationManager.AppSettings("CacheName") + "_UserID"))
        ' Rows(0) is read without a count check, so this page expects the signed-in user's row to
        ' exist in the prefixed User table.
        Dim UserInfoDt As DataTable = DbHelper.ExecuteDataset("Select U_Virtual,U_UserFace,U_AuthEmail,U_AuthMobile,U_AuthRealName,U_ComMark,U_ComDomain,U_ComDomainStopDate,U_ComDomainMark From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & UserID).Tables(0)
        UserVirtual = UserInfoDt.Rows(0).Item("U_Virtual").ToString()
        UserFace = UserInfoDt.Rows(0).Item("U_UserFace")
        AuthEmail = UserInfoDt.Rows(0).Item("U_AuthEmail")
        AuthMobile = UserInfoDt.Rows(0).Item("U_AuthMobile")
        AuthRealName = UserInfoDt.Rows(0).Item("U_AuthRealName")
        ' U_ComMark picks the shop text: 0 links to the form to apply for a shop, 1 shows "under
        ' review", 2 links to the shop, and any other value shows "locked".
        If UserInfoDt.Rows(0).Item("U_ComMark") = 0 Then
            ComUrlStr = "<a href=""" & PageLink("ComEdit.aspx") & """>申请开通商铺</a>"
        ElseIf UserInfoDt.Rows(0).Item("U_ComMark") = 1 Then
            ComUrlStr = "审核中"
        ElseIf UserInfoDt.Rows(0).Item("U_ComMark") = 2 Then
            ' FormatComUrl gets one comma-joined string of domain, stop date, domain mark and user
            ' ID, with a trailing comma; for example domain "abc", an empty stop date, mark 0 and
            ' user 15 give "abc,,0,15,".
            ComUrlStr = "<a href=""" & FormatComUrl(UserInfoDt.Rows(0).Item("U_ComDomain").ToString() & "," & UserInfoDt.Rows(0).Item("U_ComDomainStopDate").ToString() & "," & UserInfoDt.Rows(0).Item("U_ComDomainMark").ToString() & "," & UserID & ",") & """ target=""_blank"">访问商铺</a>"
        Else
            ComUrlStr = "已锁定"
        End If
        ' The row's values are already copied into fields, so the table can be disposed before the
        ' count queries run.
        UserInfoDt.Dispose()
        UserInfoDt = Nothing
        ' Real-name verification counts as passed only at value 3, while email and mobile count as
        ' passed at 2.
        If AuthRealName = 3 Then
            AuthRealNamePic = "<img src=""Images/auth_name_y.gif"" alt=""已通过实名认证""/>"
        Else
            AuthRealNamePic = "<img src=""Images/auth_name_n.gif"" alt=""未通过实名认证""/>"
        End If
        If AuthEmail = 2 Then
            AuthEmailPic = "<img src=""Images/auth_email_y.gif"" alt=""已通过邮箱认证""/>"
        Else
            AuthEmailPic = "<img src=""Images/auth_email_n.gif"" alt=""未通过邮箱认证""/>"
        End If
        If AuthMobile = 2 Then
            AuthMobilePic = "<img src=""Images/auth_mobile_y.gif"" alt=""已通过手机认证""/>"
        Else
            AuthMobilePic = "<img src=""Images/auth_mobile_n.gif"" alt=""未通过手机认证""/>"
        End If
        ' I_Mark below 2 counts states 0 and 1, so NoMarkInfoCount (state 0 only) can never be
        ' larger than InfoCount.
        InfoCount = DbHelper.ExecuteScalar(CommandType.Text, "Select Count(I_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_UserID=" & UserID & " And I_Mark<2")
        NoMarkInfoCount = DbHelper.ExecuteScalar(CommandType.Text, "Select Count(I_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_UserID=" & UserID & " And I_Mark=0")
        InfoCommentsCount = DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_UserID=" & UserID & " And C_Type=0")
        NoMarkInfoCommentsCount = DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_UserID=" & UserID & " And C_Type=0 And C_Mark=0")
        ' This counts messages addressed to this user and also those with recipient ID 1.
        MessageCount = DbHelper.ExecuteScalar(CommandType.Text, "Select Count(M_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Message] Where (M_RUserID=" & UserID & " Or M_RUserID=1)")
        ' M_Mark holds comma-wrapped IDs of the users who have read the message; matching ",15,"
        ' keeps user 15 from matching a list that contains only 115.
        OnMarkMessageCount = DbHelper.ExecuteScalar(CommandType.Text, "Select Count(M_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Message] Where (M_RUserID=" & UserID & " Or M_RUserID=1) And Not M_Mark Like '%," & UserID & ",%'")
        NewsMessageCount = DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_UserID=" & UserID & " And C_Type=1")
        OnMarkNewsMessageCount = DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_UserID=" & UserID & " And C_Type=1 And C_Mark=0")
        ' These two queries repeat the C_Type=1 queries above, so NewsCommentsCount always equals
        ' NewsMessageCount and NoMarkNewsCommentsCount always equals OnMarkNewsMessageCount.
        NewsCommentsCount = DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_UserID=" & UserID & " And C_Type=1")
        NoMarkNewsCommentsCount = DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_UserID=" & UserID & " And C_Type=1 And C_Mark=0")
    End Sub

End Class
