<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComAdList" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>商铺广告</title></head>
<body>
<h3><a href="Admin_ComList.aspx">商铺管理</a> &gt; <asp:Label ID="Navigation" runat="server" /> 商铺广告</h3>
<form method="get" action="Admin_ComAdList.aspx" onsubmit="return confirm('确定删除选中的广告？');">
<input type="hidden" name="act" value="del" /><input type="hidden" name="ComID" value="<%= ComID %>" />
<table border="1" cellspacing="0" cellpadding="3">
<tr><th></th><th>ID</th><th>标题</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%# Eval("A_ID") %>" /></td><td><%# Eval("A_ID") %></td><td><%# Eval("A_Title") %></td><td><%# Eval("A_OrderID") %></td>
<td><a href="Admin_ComAd.aspx?ID=<%# Eval("A_ID") %>">编辑</a>
<a href="Admin_ComAdList.aspx?act=del&amp;ComID=<%= ComID %>&amp;ID=<%# Eval("A_ID") %>" onclick="return confirm('确定删除？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" />
</form>
</body>
</html>
