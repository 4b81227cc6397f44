<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_SendMessage" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>发送短信</title></head>
<body>
<p>发送短信 <a href="Admin_MessageList.aspx">短信管理</a></p>
<form id="YTForm" runat="server">
<table border="1">
<tr><td>发送给</td><td><asp:RadioButtonList ID="usertype" runat="server" RepeatLayout="Flow" RepeatDirection="Horizontal"><asp:ListItem Value="0" Selected="True">所有会员</asp:ListItem><asp:ListItem Value="1">指定会员</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>用户名</td><td><asp:TextBox ID="username" runat="server" Columns="60" /> (多个用英文逗号分隔)</td></tr>
<tr><td>标题</td><td><asp:TextBox ID="m_title" runat="server" Columns="60" /></td></tr>
<tr><td>内容</td><td><asp:TextBox ID="m_text" runat="server" TextMode="MultiLine" Rows="8" Columns="60" /></td></tr>
</table>
<asp:Button ID="Button1" runat="server" Text="发送" />
</form>
</body>
</html>
