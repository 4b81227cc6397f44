<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_UpSet" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>上传设置</title></head>
<body>
<h3>上传设置</h3>
<form id="form1" runat="server">
<table>
<tr><td>加水印的最小宽度(0为不加水印)</td><td><asp:TextBox ID="UpSet_0" runat="server" Columns="6" /></td></tr>
<tr><td>加水印的最小高度</td><td><asp:TextBox ID="UpSet_1" runat="server" Columns="6" /></td></tr>
<tr><td>水印图片</td><td><asp:TextBox ID="UpSet_2" runat="server" Columns="40" /></td></tr>
<tr><td>水印位置</td><td><asp:DropDownList ID="UpSet_3" runat="server" AutoPostBack="true">
<asp:ListItem Value="0">右上</asp:ListItem><asp:ListItem Value="1">左上</asp:ListItem><asp:ListItem Value="2">左下</asp:ListItem><asp:ListItem Value="3">右下</asp:ListItem>
</asp:DropDownList></td></tr>
<tr><td><asp:Label ID="UpSet_4_str" runat="server" /></td><td><asp:TextBox ID="UpSet_4" runat="server" Columns="6" /> 像素</td></tr>
<tr><td><asp:Label ID="UpSet_5_str" runat="server" /></td><td><asp:TextBox ID="UpSet_5" runat="server" Columns="6" /> 像素</td></tr>
</table>
<asp:Button ID="Button1" runat="server" Text="保存" />
</form>
</body>
</html>
