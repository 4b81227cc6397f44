<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_HelpCategory" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>帮助分类</title></head>
<body>
<h3>帮助分类 <a href="Admin_HelpList.aspx">帮助管理</a></h3>
<form method="post" action="Admin_HelpCategory.aspx?Act=edit">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>ID</th><th>名称</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="HelpCategory_Repeater" runat="server"><ItemTemplate>
<tr><td><%# XPath("@t_id") %><input type="hidden" name="T_ID" value="<%# XPath("@t_id") %>" /></td>
<td><input name="T_Name_<%# XPath("@t_id") %>" value="<%# XPath("@t_name") %>" /></td>
<td><input name="T_OrderID_<%# XPath("@t_id") %>" value="<%# XPath("@t_orderid") %>" size="4" /></td>
<td><a href="Admin_HelpList.aspx?HID=<%# XPath("@t_id") %>">帮助</a> <a href="Admin_HelpCategory.aspx?Act=del&amp;T_ID=<%# XPath("@t_id") %>" onclick="return confirm('删除该分类？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form method="post" action="Admin_HelpCategory.aspx?Act=add">
添加分类：名称 <input name="T_Name" /> 排序 <input name="T_OrderID" value="0" size="4" /> <input type="submit" value="添加" />
</form>
</body>
</html>
