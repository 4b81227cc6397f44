<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComOnline" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>在线客服</title></head>
<body>
<h3><a href="Admin_ComList.aspx">商铺管理</a> &gt; <asp:Label ID="Navigation" runat="server" /> 在线客服</h3>
<form method="post" action="Admin_ComOnline.aspx?ComID=<%= ComID %>&amp;Act=edit">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>名称</th><th>号码</th><th>类型</th><th>操作</th></tr>
<asp:Repeater ID="Repeater" runat="server"><ItemTemplate>
<tr><td><input type="hidden" name="O_ID" value="<%# Eval("O_ID") %>" /><input type="text" name="O_Name_<%# Eval("O_ID") %>" value="<%# Eval("O_Name") %>" /></td>
<td><input type="text" name="O_Uin_<%# Eval("O_ID") %>" value="<%# Eval("O_Uin") %>" /></td>
<td><select name="O_Type_<%# Eval("O_ID") %>"><option value="0">QQ</option><option value="1"<%# If(Eval("O_Type") = 1, " selected=""selected""", "") %>>阿里旺旺</option><option value="2"<%# If(Eval("O_Type") = 2, " selected=""selected""", "") %>>MSN</option></select></td>
<td><a href="Admin_ComOnline.aspx?ComID=<%= ComID %>&amp;Act=del&amp;O_ID=<%# Eval("O_ID") %>" onclick="return confirm('确定删除？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<h4>添加客服</h4>
<form method="post" action="Admin_ComOnline.aspx?ComID=<%= ComID %>&amp;Act=add">
名称 <input type="text" name="O_Name" /> 号码 <input type="text" name="O_Uin" />
<select name="O_Type"><option value="0">QQ</option><option value="1">阿里旺旺</option><option value="2">MSN</option></select> <input type="submit" value="添加" />
</form>
</body>
</html>
