<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_InfoCharges" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>信息增值服务</title></head>
<body>
<p><a href="Admin_InfoList.aspx">信息管理</a> &gt; 增值服务 (会员开通时按<%=DName%>收费)</p>
<form id="form1" runat="server">
<asp:Table ID="Table1" runat="server" BorderWidth="1">
<asp:TableRow runat="server"><asp:TableCell runat="server">标题</asp:TableCell><asp:TableCell ID="TitleContainer" runat="server" /></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">标题颜色</asp:TableCell><asp:TableCell ID="ColorContainer" runat="server"><asp:CheckBox ID="Color" runat="server" Text="开通" /></asp:TableCell></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">预览图</asp:TableCell><asp:TableCell ID="PreviewPicContainer" runat="server"><asp:CheckBox ID="PreviewPic" runat="server" Text="开通" /></asp:TableCell></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">多图</asp:TableCell><asp:TableCell ID="PicContainer" runat="server"><asp:CheckBox ID="Pic" runat="server" Text="开通" /></asp:TableCell></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">编辑器</asp:TableCell><asp:TableCell ID="EditorContainer" runat="server"><asp:CheckBox ID="Editor" runat="server" Text="开通" /></asp:TableCell></asp:TableRow>
<asp:TableRow runat="server"><asp:TableCell runat="server">竞价</asp:TableCell><asp:TableCell ID="BiddingContainer" runat="server">出价 <asp:TextBox ID="Bidding" runat="server" Columns="6" /> 截止日期 <asp:TextBox ID="BiddingStopDate" runat="server" Columns="10" /></asp:TableCell></asp:TableRow>
</asp:Table>
<asp:Button ID="Button1" runat="server" Text="提交" />
</form>
</body>
</html>
