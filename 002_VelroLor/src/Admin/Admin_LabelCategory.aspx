<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_LabelCategory" %>
<% Dim CatID As Integer = VelroLor.Comm.YTGlobal.Strint(Request.QueryString("ID")) %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>标签分类</title></head>
<body>
<p><a href="Admin_LabelCategory.aspx">标签分类</a><asp:Label ID="Navigation" runat="server" /> <a href="Admin_Label.aspx">自定义标签</a></p>
<form method="post" action="Admin_LabelCategory.aspx?Act=edit&amp;ID=<%=CatID%>">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>ID</th><th>名称</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="L_CategoryRepeater" runat="server"><ItemTemplate>
<tr><td><%# XPath("@t_id") %><input type="hidden" name="T_ID" value="<%# XPath("@t_id") %>" /></td>
<td><input name="T_Name_<%# XPath("@t_id") %>" value="<%# XPath("@t_name") %>" /></td>
<td><input name="T_OrderID_<%# XPath("@t_id") %>" value="<%# XPath("@t_orderid") %>" size="4" /></td>
<td><a href="?ID=<%# XPath("@t_id") %>">子分类</a> <a href="Admin_Label.aspx?LCategoryID=<%# XPath("@t_id") %>">标签</a> <a href="?Act=del&amp;T_ID=<%# XPath("@t_id") %>" onclick="return confirm('删除分类及其子分类和标签？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form method="post" action="Admin_LabelCategory.aspx?Act=add&amp;ID=<%=CatID%>">
添加分类：名称 <input name="T_Name" /> 排序 <input name="T_OrderID" value="0" size="4" /> <input type="submit" value="添加" />
</form>
</body>
</html>
