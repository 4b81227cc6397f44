<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComCategory" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>商铺分类</title></head>
<body>
<h3><a href="Admin_ComList.aspx">商铺管理</a> &gt; <asp:Label ID="Navigation" runat="server" /></h3>
<p><a href="Admin_ComCategory.aspx?ComID=<%= ComID %>">产品分类</a> | <a href="Admin_ComCategory.aspx?ComID=<%= ComID %>&amp;T=1">新闻分类</a> | <a href="Admin_ComCategory.aspx?ComID=<%= ComID %>&amp;T=3">相册分类</a></p>
<form method="post" action="Admin_ComCategory.aspx?ComID=<%= ComID %>&amp;T=<%= T %>&amp;TID=<%= TID %>&amp;Act=edit">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>ID</th><th>分类名称</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="Repeater" runat="server"><ItemTemplate>
<tr><td><%# Eval("T_ID") %><input type="hidden" name="T_ID" value="<%# Eval("T_ID") %>" /></td>
<td><input type="text" name="T_Name_<%# Eval("T_ID") %>" value="<%# Eval("T_Name") %>" /></td>
<td><input type="text" name="T_OrderID_<%# Eval("T_ID") %>" value="<%# Eval("T_OrderID") %>" size="4" /></td>
<td><a href="Admin_ComCategory.aspx?ComID=<%= ComID %>&amp;T=<%= T %>&amp;TID=<%# Eval("T_ID") %>">子分类</a>
<a href="Admin_ComCategory.aspx?ComID=<%= ComID %>&amp;T=<%= T %>&amp;TID=<%= TID %>&amp;Act=del&amp;T_ID=<%# Eval("T_ID") %>" onclick="return confirm('删除分类将同时删除其下的内容，确定？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<h4>添加分类</h4>
<form method="post" action="Admin_ComCategory.aspx?ComID=<%= ComID %>&amp;T=<%= T %>&amp;TID=<%= TID %>&amp;Act=add">
名称 <input type="text" name="T_Name" /> 排序 <input type="text" name="T_OrderID" value="0" size="4" /> <input type="submit" value="添加" />
</form>
</body>
</html>
