<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_News" ValidateRequest="false" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>新闻</title>
<script type="text/javascript" src="../js/jquery.js"></script>
<script type="text/javascript" src="../js/CreateSelect.js"></script>
</head>
<body>
<p><a href="Admin_NewsList.aspx">新闻管理</a> &gt; <asp:Label ID="Navigation" runat="server" /></p>
<form id="YTForm" runat="server">
<asp:HiddenField ID="RanNum" runat="server" /><asp:HiddenField ID="N_PreviewPic" runat="server" />
<table border="1">
<tr><td>标题</td><td><asp:TextBox ID="N_Title" runat="server" Columns="60" /></td></tr>
<tr><td>分站</td><td><span id="CityList"><asp:HiddenField ID="CityID" runat="server" /></span></td></tr>
<tr><td>分类</td><td><span id="NCategoryList"><asp:HiddenField ID="NCategoryID" runat="server" /></span></td></tr>
<tr><td>转向链接</td><td><asp:TextBox ID="N_Url" runat="server" Columns="60" /> (填写链接时不填内容)</td></tr>
<tr><td>内容</td><td><asp:TextBox ID="N_Text" runat="server" TextMode="MultiLine" Rows="12" Columns="80" /></td></tr>
<tr><td>来源</td><td><asp:TextBox ID="N_Source" runat="server" /></td></tr>
<tr><td>作者</td><td><asp:TextBox ID="N_Author" runat="server" /></td></tr>
<tr><td>人气</td><td><asp:TextBox ID="N_Popularity" runat="server" Columns="6" /></td></tr>
<tr><td>属性</td><td><asp:CheckBox ID="N_Tj" runat="server" Text="推荐" /> <asp:CheckBox ID="N_Hdp" runat="server" Text="幻灯片" /></td></tr>
</table>
<asp:Button ID="Button1" runat="server" Text="提交" />
</form>
<script type="text/javascript">
if (window.CreateSelect) $(function(){
	CreateSelect("CityList","CityID",$("#CityID").val(),0,"选择分站","","../ajax/City");
	CreateSelect("NCategoryList","NCategoryID",$("#NCategoryID").val(),0,"选择分类","","../ajax/NewsCategory");
});
</script>
</body>
</html>
