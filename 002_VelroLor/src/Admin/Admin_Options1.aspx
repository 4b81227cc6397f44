<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_Options1" %>
<% Dim OID As Integer = VelroLor.Comm.YTGlobal.Strint(Request.QueryString("OID")) %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>自定义选项值</title></head>
<body>
<h3><a href="Admin_Options.aspx">自定义选项</a> &gt; 选项值</h3>
<form method="post" action="Admin_Options1.aspx?act=edit&amp;OID=<%= OID %>">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>ID</th><th>选项值</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="Admin_Options_Repeater" runat="server"><ItemTemplate>
<tr><td><%# XPath("@o_id") %><input type="hidden" name="O_ID" value="<%# XPath("@o_id") %>" /></td>
<td><input name="O_Name_<%# XPath("@o_id") %>" value="<%# XPath("@o_name") %>" /></td>
<td><input name="O_OrderID_<%# XPath("@o_id") %>" value="<%# XPath("@o_orderid") %>" size="4" /></td>
<td><a href="Admin_Options1.aspx?act=del&amp;OID=<%# XPath("@o_pid") %>&amp;O_ID=<%# XPath("@o_id") %>" onclick="return confirm('删除该选项值？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form method="post" action="Admin_Options1.aspx?act=add&amp;OID=<%= OID %>">
添加选项值：<input name="Name_0" /> 排序 <input name="OrderID_0" value="0" size="4" /> <input type="submit" value="添加" />
</form>
</body>
</html>
