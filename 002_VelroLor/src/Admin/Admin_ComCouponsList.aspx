<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComCouponsList" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>优惠券管理</title></head>
<body>
<h3><a href="Admin_ComList.aspx">商铺管理</a> &gt; <asp:Label ID="Navigation" runat="server" /> 优惠券管理</h3>
<form id="form1" runat="server">
<asp:CheckBox ID="Tj" runat="server" Text="推荐" />
<asp:TextBox ID="Key" runat="server" />
<input type="button" value="搜索" onclick="location='?ComID=<%= ComID %>&amp;Tj='+(document.getElementById('Tj').checked?1:0)+'&amp;key='+escape(document.getElementById('Key').value);" />
</form>
<form method="get" action="Admin_ComCouponsList.aspx" onsubmit="return confirm('确定删除选中的优惠券？');">
<input type="hidden" name="act" value="del" /><input type="hidden" name="ComID" value="<%= ComID %>" />
<table border="1" cellspacing="0" cellpadding="3">
<tr><th></th><th>ID</th><th>标题</th><th>商铺</th><th>操作</th></tr>
<asp:Repeater ID="Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%# Eval("C_ID") %>" /></td><td><%# Eval("C_ID") %></td>
<td><a href="../Company/Coupons.aspx?ID=<%# Eval("C_ID") %>&amp;ComID=<%# Eval("C_ComID") %>" target="_blank"><%# Eval("C_Title") %></a></td>
<td><a href="Admin_ComCouponsList.aspx?ComID=<%# Eval("C_ComID") %>"><%# Eval("U_ComName") %></a></td>
<td><a href="Admin_ComCoupons.aspx?ID=<%# Eval("C_ID") %>">编辑</a>
<a href="Admin_ComCouponsList.aspx?act=del&amp;ComID=<%= ComID %>&amp;ID=<%# Eval("C_ID") %>" onclick="return confirm('确定删除？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
