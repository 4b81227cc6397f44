<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComProduct" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>编辑产品</title></head>
<body>
<h3><a href="Admin_ComProductList.aspx?ComID=<%= ComID %>">产品管理</a> &gt; 编辑产品</h3>
<form id="YTForm" runat="server">
<asp:HiddenField ID="P_RanNum" runat="server" />
<asp:HiddenField ID="P_CategoryID" runat="server" />
<asp:HiddenField ID="P_ComCategoryID" runat="server" />
<asp:HiddenField ID="P_PreviewPic" runat="server" />
<table border="1" cellspacing="0" cellpadding="3">
<tr><td>产品名称</td><td><asp:TextBox ID="P_Name" runat="server" Columns="40" /> <asp:CheckBox ID="P_Tj" runat="server" Text="推荐" /></td></tr>
<tr><td>价格</td><td><asp:TextBox ID="P_Price" runat="server" /> 元</td></tr>
<tr><td>规格</td><td><asp:TextBox ID="P_Specification" runat="server" /></td></tr>
<tr><td>新旧</td><td><asp:RadioButtonList ID="P_Type" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
<asp:ListItem Value="0" Selected="True">全新</asp:ListItem>
<asp:ListItem Value="1">二手</asp:ListItem>
</asp:RadioButtonList></td></tr>
<tr><td>运费(首件/每增一件)</td><td>
EMS <asp:TextBox ID="P_Ems" runat="server" Columns="4" />/<asp:TextBox ID="P_EmsAdd" runat="server" Columns="4" /><br />
快递 <asp:TextBox ID="P_KuaiDi" runat="server" Columns="4" />/<asp:TextBox ID="P_KuaiDiAdd" runat="server" Columns="4" /><br />
平邮 <asp:TextBox ID="P_PingYou" runat="server" Columns="4" />/<asp:TextBox ID="P_PingYouAdd" runat="server" Columns="4" /></td></tr>
<tr><td>所在地</td><td><asp:TextBox ID="P_Add" runat="server" /></td></tr>
<tr><td>产品简介</td><td><asp:TextBox ID="P_Text" runat="server" TextMode="MultiLine" Columns="60" Rows="8" /></td></tr>
<tr><td></td><td><asp:Button ID="Button1" runat="server" Text="保存" /></td></tr>
</table>
</form>
</body>
</html>
