<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_Login" %>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>后台登录</title></head>
<body>
<h3>后台管理登录</h3>
<form method="post" action="Admin_Login.aspx?act=login">
<table>
<tr><td>用户名</td><td><input name="UserName" /></td></tr>
<tr><td>密码</td><td><input name="UserPass" type="password" /></td></tr>
<tr><td>验证码</td><td><input name="Proof" size="6" /> <img src="../GetCode.aspx" alt="验证码" onclick="this.src='../GetCode.aspx?'+Math.random()" /></td></tr>
</table>
<input type="submit" value="登录" />
</form>
</body>
</html>
