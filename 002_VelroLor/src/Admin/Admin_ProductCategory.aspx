<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ProductCategory" %>
<% Dim TID As Integer = VelroLor.Comm.YTGlobal.Strint(Request.QueryString("TID")) %>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>产品分类</title></head>
<body>
<h3><a href="Admin_ProductCategory.aspx">产品分类</a><asp:Label ID="Navigation" runat="server" /></h3>
<form method="post" action="Admin_ProductCategory.aspx?Act=edit&amp;TID=<%= TID %>">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>ID</th><th>名称</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="ProductCategoryRepeater" runat="server"><ItemTemplate>
<tr><td><%# XPath("@t_id") %><input type="hidden" name="T_ID" value="<%# XPath("@t_id") %>" /></td>
<td><input name="T_Name_<%# XPath("@t_id") %>" value="<%# XPath("@t_name") %>" /></td>
<td><input name="T_OrderID_<%# XPath("@t_id") %>" value="<%# XPath("@t_orderid") %>" size="4" /></td>
<td><a href="Admin_ProductCategory.aspx?TID=<%# XPath("@t_id") %>">子分类</a> <a href="Admin_ProductCategory.aspx?Act=del&amp;T_ID=<%# XPath("@t_id") %>" onclick="return confirm('删除该分类及其子分类？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form method="post" action="Admin_ProductCategory.aspx?Act=add&amp;TID=<%= TID %>">
<h4>添加分类</h4>
<input type="hidden" name="CountRows" value="2" />
<% For i As Integer = 0 To 2 %>
名称 <input name="Name_<%= i %>" /> 排序 <input name="OrderID_<%= i %>" value="0" size="4" /><br />
<% Next %>
<input type="submit" value="添加" />
</form>
</body>
</html>
