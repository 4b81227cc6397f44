<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComDomain" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>绑定域名</h3>
<% If U_ComDomain <> "" Then %>
<p>当前域名：<%= U_ComDomain %>　状态：<%= If(U_ComDomainMark = 1, "已生效", "审核中") %>　到期：<%= U_ComDomainStopDate %></p>
<% End If %>
<p>绑定费用：<%= VirSet8 %>，您的余额：<%= U_Virtual %>（首次绑定收费，有效期一年；留空为解除绑定）</p>
<form id="YTForm" runat="server">
域名：<asp:TextBox ID="ComDomain" runat="server" Columns="40" /> <asp:Button ID="Button1" runat="server" Text="保存" />
</form>
</asp:Content>
