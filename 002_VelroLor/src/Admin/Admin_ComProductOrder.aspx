<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComProductOrder" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>产品订单</title></head>
<body>
<h3><a href="Admin_ComProductOrder.aspx">产品订单</a> <asp:Label ID="Navigation" runat="server" /></h3>
<form method="get" action="Admin_ComProductOrder.aspx">
订单号 <input type="text" name="OrderID" value="<%= If(OrderID > 0, OrderID.ToString, "") %>" /> <input type="submit" value="查找" />
<a href="Admin_ComProductOrder.aspx?act=del" onclick="return confirm('删除六个月以前的全部订单？');">删除六个月以前的订单</a>
</form>
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>订单号</th><th>产品</th><th>数量</th><th>下单时间</th><th>状态</th><th>操作</th></tr>
<asp:Repeater ID="Repeater" runat="server"><ItemTemplate>
<tr><td><%# CInt(Eval("O_ID")).ToString("000000000") %></td><td><a href="Admin_ComProductOrder.aspx?PID=<%# Eval("P_ID") %>"><%# Eval("P_Name") %></a></td>
<td><%# Eval("O_Quantity") %></td><td><%# Eval("O_StartDate") %></td><td><%# Eval("O_TradeStatus") %></td>
<td><a href="Admin_ComViewProductOrder.aspx?ID=<%# Eval("O_ID") %>">查看</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
