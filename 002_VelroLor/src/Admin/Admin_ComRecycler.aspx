<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComRecycler" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>商铺回收站</title></head>
<body>
<h3>商铺回收站</h3>
<form id="Form1" runat="server">
商铺名称 <asp:TextBox ID="Key" runat="server" />
<input type="button" value="搜索" onclick="location='?Key='+escape(document.getElementById('Key').value);" />
</form>
<form method="get" action="Admin_ComRecycler.aspx">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th></th><th>ID</th><th>会员</th><th>商铺名称</th><th>注册日期</th><th>操作</th></tr>
<asp:Repeater ID="Admin_ComRecycler_Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%# Eval("U_ID") %>" /></td><td><%# Eval("U_ID") %></td><td><%# Eval("U_UserName") %></td><td><%# Eval("U_ComName") %></td><td><%# Eval("U_ComRegDate") %></td>
<td><a href="Admin_ComRecycler.aspx<%= PageUrl %>&amp;Act=restore&amp;ID=<%# Eval("U_ID") %>">还原</a>
<a href="Admin_ComRecycler.aspx<%= PageUrl %>&amp;Act=del&amp;ID=<%# Eval("U_ID") %>" onclick="return confirm('彻底删除后不能恢复，确定？');">彻底删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<select name="Act"><option value="restore">还原选中</option><option value="del">彻底删除选中</option></select>
<input type="submit" value="执行" onclick="return confirm('确定？');" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
