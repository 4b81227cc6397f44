<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_CityAdmin" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>分站设置</title>
<script type="text/javascript" src="../js/jquery.js"></script>
<script type="text/javascript" src="../js/CreateSelect.js"></script>
</head>
<body>
<h3>分站设置</h3>
<p>分站：<span id="CityList"><input type="hidden" id="CityID" value="<%= CID %>" /></span></p>
<form id="YTForm" runat="server">
<asp:HiddenField ID="C_ID" runat="server" />
<table>
<tr><td>模板</td><td><asp:DropDownList ID="C_Template" runat="server" /></td></tr>
<tr><td>首页模板</td><td><asp:DropDownList ID="C_IndexTemplate" runat="server" /></td></tr>
<tr><td>分站名称</td><td><asp:TextBox ID="C_WebSet_0" runat="server" /></td></tr>
<tr><td>网站标题</td><td><asp:TextBox ID="C_WebSet_1" runat="server" Columns="60" /></td></tr>
<tr><td>网站描述</td><td><asp:TextBox ID="C_WebSet_2" runat="server" Columns="60" /></td></tr>
<tr><td>关键词</td><td><asp:TextBox ID="C_WebSet_3" runat="server" Columns="60" /></td></tr>
<tr><td>Logo</td><td><asp:TextBox ID="C_WebSet_4" runat="server" Columns="60" /></td></tr>
<tr><td>ICP备案号</td><td><asp:TextBox ID="C_WebSet_5" runat="server" /></td></tr>
<tr><td>邮箱</td><td><asp:TextBox ID="C_WebSet_6" runat="server" /></td></tr>
<tr><td>电话</td><td><asp:TextBox ID="C_WebSet_7" runat="server" /></td></tr>
<tr><td>QQ</td><td><asp:TextBox ID="C_WebSet_8" runat="server" /></td></tr>
<tr><td>地址</td><td><asp:TextBox ID="C_WebSet_9" runat="server" Columns="60" /></td></tr>
</table>
<asp:Button ID="Button1" runat="server" Text="保存" />
</form>
<script type="text/javascript">
if (window.CreateSelect) $(function(){
	CreateSelect("CityList","CityID",<%= CID %>,0,"选择分站",function(){ if ($("#CityID").val() != "<%= CID %>") location = "Admin_CityAdmin.aspx?CID=" + $("#CityID").val(); },"../ajax/City");
});
</script>
</body>
</html>
