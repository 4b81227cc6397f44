<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserMessageOutBox" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>发件箱</h3>
<table>
<tr><th>收件人</th><th>标题</th><th>内容</th><th>时间</th></tr>
<asp:Repeater ID="UserMessageOutBox_Repeater" runat="server"><ItemTemplate>
<tr><td><%#Eval("U_UserName")%></td><td><%#Eval("M_Title")%></td><td><%#Eval("M_Text")%></td><td><%#Eval("M_Date")%></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</asp:Content>
