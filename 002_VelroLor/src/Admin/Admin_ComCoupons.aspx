<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComCoupons" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>编辑优惠券</title></head>
<body>
<h3><a href="Admin_ComCouponsList.aspx?ComID=<%= ComID %>">优惠券管理</a> &gt; <asp:Label ID="Navigation" runat="server" /> 编辑优惠券</h3>
<form id="YTForm" runat="server">
<asp:HiddenField ID="C_RanNum" runat="server" />
<asp:HiddenField ID="C_PreviewPic" runat="server" />
<asp:HiddenField ID="C_Pic" runat="server" />
<table border="1" cellspacing="0" cellpadding="3">
<tr><td>标题</td><td><asp:TextBox ID="C_Title" runat="server" Columns="40" /> <asp:CheckBox ID="C_Tj" runat="server" Text="推荐" /></td></tr>
<tr><td>有效期至</td><td><asp:TextBox ID="C_StopDate" runat="server" /></td></tr>
<tr><td>简介</td><td><asp:TextBox ID="C_Text" runat="server" TextMode="MultiLine" Columns="60" Rows="8" /></td></tr>
<tr><td></td><td><asp:Button ID="Button1" runat="server" Text="保存" /></td></tr>
</table>
</form>
</body>
</html>
