<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComAd" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>编辑广告</title></head>
<body>
<h3><a href="Admin_ComAdList.aspx?ComID=<%= ComID %>">商铺广告</a> &gt; <asp:Label ID="Navigation" runat="server" /> 编辑广告</h3>
<form id="YTForm" runat="server">
<asp:HiddenField ID="A_RanNum" runat="server" />
<asp:HiddenField ID="A_Pic" runat="server" />
<table border="1" cellspacing="0" cellpadding="3">
<tr><td>标题</td><td><asp:TextBox ID="A_Title" runat="server" Columns="40" /></td></tr>
<tr><td>链接</td><td><asp:TextBox ID="A_Url" runat="server" Columns="40" /></td></tr>
<tr><td>图片</td><td><img src="../<%= A_Pic.Value %>" width="200" alt="" /></td></tr>
<tr><td></td><td><asp:Button ID="Button1" runat="server" Text="保存" /></td></tr>
</table>
</form>
</body>
</html>
