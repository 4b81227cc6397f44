<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserViewProductOrder" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>订单详情</h3>
<asp:Table ID="Table1" runat="server">
<asp:TableRow runat="server"><asp:TableCell runat="server">订单号：</asp:TableCell><asp:TableCell ID="orderid" runat="server" /></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">下单时间：</asp:TableCell><asp:TableCell ID="orderdate" runat="server" /></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">产品：</asp:TableCell><asp:TableCell ID="productname" runat="server" /></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">单价：</asp:TableCell><asp:TableCell ID="price" runat="server" /></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">数量：</asp:TableCell><asp:TableCell ID="quantity" runat="server" /></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">运费：</asp:TableCell><asp:TableCell ID="logisticstype" runat="server" /></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">总计：</asp:TableCell><asp:TableCell ID="count" runat="server" /></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">收货人：</asp:TableCell><asp:TableCell ID="realname" runat="server" /></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">电话：</asp:TableCell><asp:TableCell ID="tel" runat="server" /></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">手机：</asp:TableCell><asp:TableCell ID="mobile" runat="server" /></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">邮编：</asp:TableCell><asp:TableCell ID="zip" runat="server" /></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">地址：</asp:TableCell><asp:TableCell ID="add" runat="server" /></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">留言：</asp:TableCell><asp:TableCell ID="text" runat="server" /></asp:TableRow>
</asp:Table>
<p><a href="UserProductOrder.aspx">返回订单列表</a></p>
</asp:Content>
