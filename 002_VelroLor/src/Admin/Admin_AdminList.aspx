<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_AdminList" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>管理员列表</title>
<script type="text/javascript" src="../js/jquery.js"></script>
<script type="text/javascript" src="../js/CreateSelect.js"></script>
</head>
<body>
<h3>管理员列表 <a href="Admin_Admin.aspx">添加管理员</a></h3>
<form id="Form1" runat="server">
<asp:HiddenField ID="Permissions" runat="server" /><asp:HiddenField ID="AdminCityPath" runat="server" />
<span id="CityList"><asp:HiddenField ID="CityID" runat="server" /></span>
帐号 <asp:TextBox ID="Key" runat="server" />
<input type="button" value="搜索" onclick="location='?CID='+document.getElementById('CityID').value+'&amp;Key='+escape(document.getElementById('Key').value)" />
</form>
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>ID</th><th>帐号</th><th>操作</th></tr>
<asp:Repeater ID="Admin_List_Repeater" runat="server"><ItemTemplate>
<tr><td><%# Eval("A_ID") %></td><td><%# Eval("A_UserName") %></td>
<td><a href="Admin_Admin.aspx?ID=<%# Eval("A_ID") %>">编辑</a> <a href="Admin_AdminList.aspx?act=del&amp;ID=<%# Eval("A_ID") %>" onclick="return confirm('删除该管理员？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
<script type="text/javascript">
if (window.CreateSelect) $(function(){ CreateSelect("CityList","CityID",$("#CityID").val(),0,"选择分站","","../ajax/City"); });
</script>
</body>
</html>
