<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_EditPass" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>密码修改</title></head>
<body>
<h3>修改帐号和密码</h3>
<form id="YTForm" runat="server" onsubmit="if (this.NUserPass.value != this.NUserPass1.value) { alert('两次输入的新密码不一致！'); return false; }">
<table>
<tr><td>帐号</td><td><asp:TextBox ID="UserName" runat="server" /></td></tr>
<tr><td>原密码</td><td><asp:TextBox ID="OUserPass" runat="server" TextMode="Password" /></td></tr>
<tr><td>新密码</td><td><asp:TextBox ID="NUserPass" runat="server" TextMode="Password" /></td></tr>
<tr><td>确认新密码</td><td><asp:TextBox ID="NUserPass1" runat="server" TextMode="Password" /></td></tr>
</table>
<asp:Button ID="Submit1" runat="server" Text="修改" />
</form>
</body>
</html>
