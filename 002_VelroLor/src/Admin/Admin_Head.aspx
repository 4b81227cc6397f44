<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_Head" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>后台管理</title></head>
<body style="background:#EEF4FB">
<b>后台管理系统</b> <asp:Label ID="LoginInfo" runat="server" />
| <asp:HyperLink ID="WebIndex" runat="server" Target="_blank" Text="网站首页" />
| <a href="Admin_Main.aspx" target="frmright">管理首页</a>
| <a href="Admin_Login.aspx?act=out" target="_top">退出</a>
</body>
</html>
