<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_UserRecycler" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>会员回收站</title></head>
<body>
<p>会员回收站 <a href="Admin_UserList.aspx">会员管理</a></p>
<form id="form1" runat="server">
用户名 <asp:TextBox ID="Key" runat="server" /> <input type="button" value="搜索" onclick="location='?Key='+escape(Key.value)" />
</form>
<table border="1">
<tr><th>ID</th><th>用户名</th><th>积分</th><th>注册时间</th><th>最后登录</th><th>操作</th></tr>
<asp:Repeater ID="Admin_UserRecycler_Repeater" runat="server"><ItemTemplate>
<tr><td><%#Eval("U_ID")%></td><td><%#Eval("U_UserName")%></td><td><%#Eval("U_Virtual")%></td><td><%#Eval("U_RegDate")%></td><td><%#Eval("U_LoginDate")%> <%#Eval("U_LoginIP")%></td>
<td><a href="<%#PageUrl%>&Act=restore&ID=<%#Eval("U_ID")%>">还原</a> <a href="<%#PageUrl%>&Act=del&ID=<%#Eval("U_ID")%>" onclick="return confirm('彻底删除会员及其信息、评论、短信、积分记录？')">彻底删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
