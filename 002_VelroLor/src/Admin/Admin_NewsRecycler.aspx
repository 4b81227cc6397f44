<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_NewsRecycler" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>新闻回收站</title>
<script type="text/javascript" src="../js/jquery.js"></script>
<script type="text/javascript" src="../js/CreateSelect.js"></script>
</head>
<body>
<p>新闻回收站 <a href="Admin_NewsList.aspx">新闻管理</a></p>
<form id="S_Form" runat="server">
<asp:HiddenField ID="PageUrl" runat="server" />
<span id="CityList"><asp:HiddenField ID="S_CID" runat="server" /></span>
<span id="NCategoryList"><asp:HiddenField ID="S_NID" runat="server" /></span>
关键字 <asp:TextBox ID="S_Key" runat="server" />
<asp:CheckBox ID="S_Tj" runat="server" Text="推荐" /> <asp:CheckBox ID="S_Hdp" runat="server" Text="幻灯片" />
<input type="button" value="搜索" onclick="location='?CID='+S_CID.value+'&NID='+S_NID.value+'&Tj='+(S_Tj.checked?1:0)+'&Hdp='+(S_Hdp.checked?1:0)+'&Key='+escape(S_Key.value)" />
</form>
<table border="1">
<tr><th>ID</th><th>标题</th><th>推荐</th><th>幻灯片</th><th>图片</th><th>操作</th></tr>
<asp:Repeater ID="Admin_NewsRecycler_Repeater" runat="server"><ItemTemplate>
<tr><td><%#Eval("N_ID")%></td><td><%#Eval("N_Title")%></td><td><%#Eval("N_Tj")%></td><td><%#Eval("N_Hdp")%></td><td><%#Eval("N_Pics")%></td>
<td><a href="<%#PageUrl.Value%>&act=restore&ID=<%#Eval("N_ID")%>">还原</a> <a href="<%#PageUrl.Value%>&act=del&ID=<%#Eval("N_ID")%>" onclick="return confirm('彻底删除？')">彻底删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
<script type="text/javascript">
if (window.CreateSelect) $(function(){
	CreateSelect("CityList","S_CID",$("#S_CID").val(),0,"选择分站","","../ajax/City");
	CreateSelect("NCategoryList","S_NID",$("#S_NID").val(),0,"选择分类","","../ajax/NewsCategory");
});
</script>
</body>
</html>
