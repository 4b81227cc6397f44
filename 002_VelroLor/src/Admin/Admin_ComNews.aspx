<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComNews" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>编辑新闻</title></head>
<body>
<h3><asp:Label ID="Navigation" runat="server" /> &gt; 编辑新闻</h3>
<form id="YTForm" runat="server">
<asp:HiddenField ID="N_RanNum" runat="server" />
<asp:HiddenField ID="N_ComCategoryID" runat="server" />
<asp:HiddenField ID="N_PreviewPic" runat="server" />
<table border="1" cellspacing="0" cellpadding="3">
<tr><td>标题</td><td><asp:TextBox ID="N_Title" runat="server" Columns="40" /> <asp:CheckBox ID="N_Tj" runat="server" Text="推荐" /></td></tr>
<tr><td>内容</td><td><asp:TextBox ID="N_Text" runat="server" TextMode="MultiLine" Columns="60" Rows="10" /></td></tr>
<tr><td></td><td><asp:Button ID="Button1" runat="server" Text="保存" /></td></tr>
</table>
</form>
</body>
</html>
