<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_EditMessage" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>编辑短信</title></head>
<body>
<p><a href="Admin_MessageList.aspx">短信管理</a> &gt; 编辑短信</p>
<form id="YTForm" runat="server">
<asp:HiddenField ID="M_ID" runat="server" />
<table border="1">
<tr><td>标题</td><td><asp:TextBox ID="M_Title" runat="server" Columns="60" /></td></tr>
<tr><td>内容</td><td><asp:TextBox ID="M_Text" runat="server" TextMode="MultiLine" Rows="8" Columns="60" /></td></tr>
</table>
<asp:Button ID="Button1" runat="server" Text="保存" />
</form>
</body>
</html>
