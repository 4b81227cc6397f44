<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._ComViewProductOrder" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>订单详情</h3>
<asp:Table ID="Table1" runat="server">
<asp:TableRow><asp:TableCell>订单号：</asp:TableCell><asp:TableCell ID="orderid" /></asp:TableRow>
<asp:TableRow><asp:TableCell>下单时间：</asp:TableCell><asp:TableCell ID="orderdate" /></asp:TableRow>
<asp:TableRow><asp:TableCell>产品：</asp:TableCell><asp:TableCell ID="productname" /></asp:TableRow>
<asp:TableRow><asp:TableCell>单价：</asp:TableCell><asp:TableCell ID="price" /></asp:TableRow>
<asp:TableRow><asp:TableCell>数量：</asp:TableCell><asp:TableCell ID="quantity" /></asp:TableRow>
<asp:TableRow><asp:TableCell>运费：</asp:TableCell><asp:TableCell ID="logisticstype" /></asp:TableRow>
<asp:TableRow><asp:TableCell>总价：</asp:TableCell><asp:TableCell ID="count" /></asp:TableRow>
<asp:TableRow><asp:TableCell>收货人：</asp:TableCell><asp:TableCell ID="realname" /></asp:TableRow>
<asp:TableRow><asp:TableCell>电话：</asp:TableCell><asp:TableCell ID="tel" /></asp:TableRow>
<asp:TableRow><asp:TableCell>手机：</asp:TableCell><asp:TableCell ID="mobile" /></asp:TableRow>
<asp:TableRow><asp:TableCell>邮编：</asp:TableCell><asp:TableCell ID="zip" /></asp:TableRow>
<asp:TableRow><asp:TableCell>地址：</asp:TableCell><asp:TableCell ID="add" /></asp:TableRow>
<asp:TableRow><asp:TableCell>留言：</asp:TableCell><asp:TableCell ID="text" /></asp:TableRow>
</asp:Table>
<p><a href="ComProductOrder.aspx">返回订单列表</a></p>
</asp:Content>
