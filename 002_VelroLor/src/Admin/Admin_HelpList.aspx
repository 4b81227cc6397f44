<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_HelpList" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>帮助管理</title>
<script type="text/javascript" src="../js/jquery.js"></script>
<script type="text/javascript" src="../js/CreateSelect.js"></script>
</head>
<body>
<h3>帮助管理 <a href="Admin_Help.aspx">添加帮助</a></h3>
<form id="form1" runat="server">
<span id="CityList"><asp:HiddenField ID="CityID" runat="server" /></span>
<asp:DropDownList ID="H_CategoryID" runat="server" />
关键字 <asp:TextBox ID="Key" runat="server" />
<input type="button" value="搜索" onclick="location='?CID='+document.getElementById('CityID').value+'&amp;HID='+document.getElementById('H_CategoryID').value+'&amp;Key='+escape(document.getElementById('Key').value)" />
</form>
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>ID</th><th>标题</th><th>操作</th></tr>
<asp:Repeater ID="Admin_HelpList_Repeater" runat="server"><ItemTemplate>
<tr><td><%# Eval("H_ID") %></td><td><%# Eval("H_Title") %></td>
<td><a href="Admin_Help.aspx?ID=<%# Eval("H_ID") %>">编辑</a> <a href="Admin_HelpList.aspx?act=del&amp;ID=<%# Eval("H_ID") %>" onclick="return confirm('删除该帮助？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
<script type="text/javascript">
if (window.CreateSelect) $(function(){ CreateSelect("CityList","CityID",$("#CityID").val(),0,"选择分站","","../ajax/City"); });
</script>
</body>
</html>
