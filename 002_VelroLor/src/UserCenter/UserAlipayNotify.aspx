<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserAlipayNotify" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>支付宝充值</h3>
<p><%=ReturnStatus%></p>
<p><a href="UserRechargeList.aspx">查看充值记录</a></p>
</asp:Content>
