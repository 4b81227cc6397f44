<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComComments" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>商铺点评</title></head>
<body>
<h3><a href="Admin_ComList.aspx">商铺管理</a> &gt; <asp:Label ID="Navigation" runat="server" /> 点评管理</h3>
<form method="get" action="Admin_ComComments.aspx" onsubmit="return confirm('确定删除选中的点评？');">
<input type="hidden" name="act" value="del" /><input type="hidden" name="ComID" value="<%= ComID %>" />
<asp:Table ID="Table1" runat="server"><asp:TableRow><asp:TableCell>评分项目：<%= CProject_0 %>&nbsp;<%= CProject_1 %>&nbsp;<%= CProject_2 %>&nbsp;<%= CProject_3 %></asp:TableCell></asp:TableRow></asp:Table>
<table border="1" cellspacing="0" cellpadding="3">
<tr><th></th><th>会员</th><th><%= CProject_0 %></th><th><%= CProject_1 %></th><th><%= CProject_2 %></th><th><%= CProject_3 %></th><th>点评内容</th><th>时间</th><th>操作</th></tr>
<asp:Repeater ID="Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%# Eval("C_ID") %>" /></td><td><%# Eval("U_UserName") %></td>
<td><%# Eval("C_Comments_0") %></td><td><%# Eval("C_Comments_1") %></td><td><%# Eval("C_Comments_2") %></td><td><%# Eval("C_Comments_3") %></td>
<td><%# Eval("C_Text") %></td><td><%# Eval("C_StartDate") %></td>
<td><a href="Admin_ComComments.aspx?act=del&amp;ComID=<%= ComID %>&amp;ID=<%# Eval("C_ID") %>" onclick="return confirm('确定删除？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
