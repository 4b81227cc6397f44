Imports System
Imports System.Data
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports System.Configuration
Imports VelroLor.Data
Imports VelroLor.Comm

Partial Class Admin_SendMessage
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Admin.CheckLogin()

        ' The page stops for any admin without permission "42".
        If Not Admin.CheckPermissions("42")
            Response.write("您无权发送短信！")
            Response.End()
        End If
    End Sub

    Protected Sub Button1_Click(sender As Object, e As System.EventArgs) Handles Button1.Click
        ' A usertype of 1 sends to the named members. Any other value inserts a single message row
        ' with no M_RUserID.
        Dim usertype As Integer = Strint(Me.usertype.Text)
        dim username as String = Replace(ReplaceTitle(me.username.Text)," ","")
        dim m_title as String=ReplaceTitle(me.m_title.Text)
        dim m_text as string=Replace(ReplaceText(me.m_text.Text),"<br />","")
		' Response.end stops the request, so nothing is sent when the title or text is empty, or
		' when usertype 1 has no names.
		If m_text="" OrElse m_title="" OrElse (usertype = 1 And username = "") Then
			Response.write("<script>alert('非法提交');history.go(-1);</script>")
			Response.end		
		End If
		If usertype = 1 Then
            Dim Dr As SqlDataReader '定义数据读取变量
            ' The comma list becomes a quoted IN list: "a,b" gives ('a','b'). Only members with
            ' U_Mark below 2 are matched.
            Dr=ExecuteReader(CommandType.Text,"Select U_ID,U_UserName From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_Mark<2 And U_UserName in ('" & Replace(Replace(username,"'","''"),",","','") & "')")
            ' Each name is wrapped in commas so that whole names can be removed as they are found.
            username ="," & username & ","
			While Dr.Read
                ' Found names are removed case-insensitively. With ",a,b,c," and a and c found,
                ' the string becomes ",b,", which leaves only the names that could not be sent to.
                username=Replace(username,"," & dr("U_UserName") & ",",",",1,-1,CompareMethod.Text)
                ' One message row is inserted per matched member, recording the sender's IP and
                ' the admin id held in session.
                ExecuteNonQuery("Insert into [" & ConfigurationManager.AppSettings("TablePrefix") & "Message] (M_RUserID,M_Title,M_Text,M_IP,M_AdminID) values (" & dr("U_ID") & ",'" & Replace(m_title,"'","''")  & "','" & Replace(m_text,"'","''") & "','" & Replace(GetIP(),"'","''") & "','" & Replace(Convert.ToString(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID")),"'","''") & "')")
			End While
            Dr.Close
			If username <> "," Then
				' Mid drops the outer commas, so ",b," is reported as "b".
				Response.write("<script>alert('用户" & Chr(-24144) & Mid(username,2,Len(username)-2) & Chr(-24143) & "发送失败，其它会员发送成功！');location='Admin_SendMessage.aspx';</script>")
			Else
				Response.write("<script>alert('发送成功！');location='Admin_SendMessage.aspx';</script>")
			End If
		Else
            ExecuteNonQuery("Insert into [" & ConfigurationManager.AppSettings("TablePrefix") & "Message] (M_Title,M_Text,M_IP,M_AdminID) values ('" & Replace(m_title,"'","''") & "','" & Replace(m_text,"'","''") & "','" & Replace(GetIP(),"'","''") & "','" & Replace(Convert.ToString(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID")),"'","''") & "')")
			Response.write("<script>alert('发送成功！');location='Admin_SendMessage.aspx';</script>")
		End If
		Response.end
    End Sub
End Class
