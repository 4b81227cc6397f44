<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_Verifyqa" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>验证问答</title></head>
<body>
<h3>验证问答</h3>
<form id="form1" runat="server">
<p>多个问题用 | 分隔，答案按同样顺序用 | 分隔。</p>
<table>
<tr><td>问题</td><td><asp:TextBox ID="Question" runat="server" TextMode="MultiLine" Rows="4" Columns="60" /></td></tr>
<tr><td>答案</td><td><asp:TextBox ID="Answer" runat="server" TextMode="MultiLine" Rows="4" Columns="60" /></td></tr>
</table>
<asp:Button ID="Button1" runat="server" Text="保存" />
</form>
</body>
</html>
