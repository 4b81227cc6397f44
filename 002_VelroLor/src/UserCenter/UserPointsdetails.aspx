<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserPointsdetails" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3><%=If(T = 0, "收入明细", "支出明细")%></h3>
<p><a href="UserPointsdetails.aspx?T=0">收入明细</a> | <a href="UserPointsdetails.aspx?T=1">支出明细</a></p>
<table>
<tr><th>编号</th><th>原因</th><th>数额</th><th>时间</th></tr>
<asp:Repeater ID="UserPointsdetails_Repeater" runat="server"><ItemTemplate>
<tr><td><%#Eval("C_ID")%></td><td><%#Eval("C_Cause")%></td><td><%#Eval("C_Virtual")%></td><td><%#Eval("C_Date")%></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</asp:Content>
