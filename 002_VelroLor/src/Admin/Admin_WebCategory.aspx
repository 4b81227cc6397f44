<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_WebCategory" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>导航分类</title></head>
<body>
<h3><a href="Admin_WebCategory.aspx">导航分类</a></h3>
<form method="post" action="Admin_WebCategory.aspx?Act=edit&amp;WID=<%= WID %>">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>ID</th><th>名称</th><th>排序</th><th>颜色</th><th>操作</th></tr>
<asp:Repeater ID="Admin_WebCategory_Repeater" runat="server"><ItemTemplate>
<tr><td><%# Eval("T_ID") %><input type="hidden" name="T_ID" value="<%# Eval("T_ID") %>" /></td>
<td><input name="T_Name_<%# Eval("T_ID") %>" value="<%# Eval("T_Name") %>" /></td>
<td><input name="T_OrderID_<%# Eval("T_ID") %>" value="<%# Eval("T_OrderID") %>" size="4" /></td>
<td><input name="T_Color_<%# Eval("T_ID") %>" value="<%# Eval("T_Color") %>" size="7" /></td>
<td><a href="Admin_WebCategory.aspx?WID=<%# Eval("T_ID") %>">子分类</a> <a href="Admin_CommonWeb.aspx?WID=<%# Eval("T_ID") %>">网址</a> <a href="Admin_WebCategory.aspx?Act=del&amp;WID=<%= WID %>&amp;T_ID=<%# Eval("T_ID") %>" onclick="return confirm('删除该分类、子分类及其下的网址？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form method="post" action="Admin_WebCategory.aspx?Act=add&amp;WID=<%= WID %>">
<h4>添加分类</h4>
<input type="hidden" name="CountRows" value="2" />
<% For i As Integer = 0 To 2 %>
名称 <input name="Name_<%= i %>" /> 排序 <input name="OrderID_<%= i %>" value="0" size="4" /> 颜色 <input name="Color_<%= i %>" size="7" /><br />
<% Next %>
<input type="submit" value="添加" />
</form>
</body>
</html>
