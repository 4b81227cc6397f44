<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_NewsCategory" %>
<% Dim NID As Integer = VelroLor.Comm.YTGlobal.Strint(Request.QueryString("NID")) %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>新闻分类</title></head>
<body>
<p><a href="Admin_NewsCategory.aspx">新闻分类</a><asp:Label ID="Navigation" runat="server" /></p>
<form method="post" action="Admin_NewsCategory.aspx?Act=edit&NID=<%=NID%>">
<table border="1">
<tr><th>ID</th><th>名称</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="NewsCategoryRepeater" runat="server"><ItemTemplate>
<tr><td><%#XPath("@t_id")%><input type="hidden" name="N_ID" value="<%#XPath("@t_id")%>" /></td>
<td><input name="N_Name_<%#XPath("@t_id")%>" value="<%#XPath("@t_name")%>" /></td>
<td><input name="N_OrderID_<%#XPath("@t_id")%>" value="<%#XPath("@t_orderid")%>" size="4" /></td>
<td><a href="?NID=<%#XPath("@t_id")%>">子分类</a> <a href="?Act=del&N_ID=<%#XPath("@t_id")%>" onclick="return confirm('删除分类及其下的新闻？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form method="post" action="Admin_NewsCategory.aspx?Act=add&NID=<%=NID%>">
添加分类：名称 <input name="N_Name" /> 排序 <input name="N_OrderID" value="0" size="4" /> <input type="submit" value="添加" />
</form>
</body>
</html>
