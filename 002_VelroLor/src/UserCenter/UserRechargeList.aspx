<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserRechargeList" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>充值记录</h3>
<table>
<tr><th>订单号</th><th>金额(元)</th><th>获得</th><th>充值时间</th></tr>
<asp:Repeater ID="UserRechargeList_Repeater" runat="server"><ItemTemplate>
<tr><td><%#Eval("R_ID")%></td><td><%#Eval("R_Amount")%></td><td><%#Eval("R_Virtual")%></td><td><%#Eval("R_RechargeDate")%></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</asp:Content>
