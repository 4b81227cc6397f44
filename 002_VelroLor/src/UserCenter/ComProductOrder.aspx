<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._ComProductOrder" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>收到的订单</h3>
<form method="get" action="ComProductOrder.aspx">订单号：<input type="text" name="id" value="<%= If(OrderID > 0, OrderID.ToString, "") %>" /> <input type="submit" value="查找" /></form>
<table>
<tr><th>订单号</th><th>产品</th><th>数量</th><th>买家</th><th>下单时间</th><th>交易状态</th><th>操作</th></tr>
<asp:Repeater ID="ComProduct_Repeater" runat="server"><ItemTemplate>
<tr><td><%# Eval("O_ID", "{0:000000000}") %></td><td><%# Eval("P_Name") %></td><td><%# Eval("O_Quantity") %></td><td><%# Eval("U_UserName") %></td><td><%# Eval("O_StartDate") %></td><td><%# Eval("O_TradeStatus") %> <%# Eval("O_trade_no") %></td>
<td><a href="<%# String.Format(ViewUrl, Eval("O_ID")) %>">查看</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</asp:Content>
