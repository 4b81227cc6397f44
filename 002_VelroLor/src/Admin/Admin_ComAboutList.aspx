<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComAboutList" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>商铺介绍</title></head>
<body>
<h3><a href="Admin_ComList.aspx">商铺管理</a> &gt; <asp:Label ID="Navigation" runat="server" /> 商铺介绍</h3>
<form method="post" action="Admin_ComAboutList.aspx?ComID=<%= ComID %>&amp;Act=edit">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>标题</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="Repeater" runat="server"><ItemTemplate>
<tr><td><input type="hidden" name="A_ID" value="<%# Eval("A_ID") %>" /><input type="text" name="A_Title_<%# Eval("A_ID") %>" value="<%# Eval("A_Title") %>" /></td>
<td><input type="text" name="A_OrderID_<%# Eval("A_ID") %>" value="<%# Eval("A_OrderID") %>" size="4" /></td>
<td><a href="Admin_ComAbout.aspx?ID=<%# Eval("A_ID") %>">编辑内容</a>
<a href="Admin_ComAboutList.aspx?ComID=<%= ComID %>&amp;Act=del&amp;A_ID=<%# Eval("A_ID") %>" onclick="return confirm('确定删除？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<h4>添加介绍</h4>
<form method="post" action="Admin_ComAboutList.aspx?ComID=<%= ComID %>&amp;Act=add">
标题 <input type="text" name="A_Title" /> 排序 <input type="text" name="A_OrderID" value="0" size="4" /> <input type="submit" value="添加" />
</form>
</body>
</html>
