<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_Help" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>帮助</title>
<script type="text/javascript" src="../js/jquery.js"></script>
<script type="text/javascript" src="../js/CreateSelect.js"></script>
</head>
<body>
<h3><a href="Admin_HelpList.aspx">帮助管理</a> &gt; <asp:Label ID="Navigation" runat="server" /> <asp:Label ID="HelpID" runat="server" /></h3>
<form id="YTForm" runat="server">
<asp:HiddenField ID="RanNum" runat="server" />
<table>
<tr><td>分类</td><td><asp:DropDownList ID="H_CategoryID" runat="server" /></td></tr>
<tr><td>分站</td><td><span id="CityList"><asp:HiddenField ID="CityID" runat="server" /></span></td></tr>
<tr><td>标题</td><td><asp:TextBox ID="H_Title" runat="server" Columns="60" /></td></tr>
<tr><td>内容</td><td><asp:TextBox ID="H_Text" runat="server" TextMode="MultiLine" Rows="12" Columns="80" /></td></tr>
</table>
<asp:Button ID="Submit" runat="server" Text="保存" />
</form>
<script type="text/javascript">
if (window.CreateSelect) $(function(){ CreateSelect("CityList","CityID",$("#CityID").val(),0,"选择分站","","../ajax/City"); });
</script>
</body>
</html>
