<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComPhotos" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>编辑图片</title></head>
<body>
<h3><a href="Admin_ComPhotosList.aspx?ComID=<%= ComID %>">图片管理</a> &gt; <asp:Label ID="Navigation" runat="server" /> 编辑图片</h3>
<form id="YTForm" runat="server">
<asp:HiddenField ID="P_RanNum" runat="server" />
<asp:HiddenField ID="P_ComCategoryID" runat="server" />
<asp:HiddenField ID="P_Pic" runat="server" />
<table border="1" cellspacing="0" cellpadding="3">
<tr><td>标题</td><td><asp:TextBox ID="P_Title" runat="server" Columns="40" /></td></tr>
<tr><td>图片</td><td><img src="../<%= P_Pic.Value %>" width="120" alt="" /></td></tr>
<tr><td>说明</td><td><asp:TextBox ID="P_Text" runat="server" TextMode="MultiLine" Columns="60" Rows="6" /></td></tr>
<tr><td></td><td><asp:Button ID="Button1" runat="server" Text="保存" /></td></tr>
</table>
</form>
</body>
</html>
