<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserProductOrder" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>我的订单</h3>
<p>订单号：<input id="OrderID" value="<%=If(OrderID > 0, OrderID.ToString, "")%>" /> <input type="button" value="查找" onclick="location='<%=KeyUrl%>'.replace('{0}',document.getElementById('OrderID').value);" /></p>
<table>
<tr><th>订单号</th><th>产品</th><th>数量</th><th>下单时间</th><th>状态</th><th>操作</th></tr>
<asp:Repeater ID="UserProduct_Repeater" runat="server"><ItemTemplate>
<tr><td><%#Eval("O_ID")%></td><td><%#Eval("P_Name")%></td><td><%#Eval("O_Quantity")%></td><td><%#Eval("O_StartDate")%></td><td><%#If(Eval("O_TradeStatus").ToString = "1", "已下单", Eval("O_TradeStatus"))%> <%#Eval("O_trade_no")%></td><td><a href="<%#String.Format(ViewUrl, Eval("O_ID"))%>">查看</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</asp:Content>
