<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_InfoRecycler" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>信息回收站</title>
<script type="text/javascript" src="../js/jquery.js"></script>
<script type="text/javascript" src="../js/CreateSelect.js"></script>
</head>
<body>
<p>信息回收站 <a href="Admin_InfoList.aspx">信息管理</a></p>
<form id="form1" runat="server">
<asp:HiddenField ID="PageUrl" runat="server" />
<span id="CityList"><asp:HiddenField ID="CityID" runat="server" /></span>
<span id="CategoryList"><asp:HiddenField ID="TypeID" runat="server" /></span>
发布者 <asp:DropDownList ID="IsUser" runat="server"><asp:ListItem Value="0">全部</asp:ListItem><asp:ListItem Value="1">游客</asp:ListItem><asp:ListItem Value="2">会员</asp:ListItem></asp:DropDownList>
标题 <asp:TextBox ID="Key" runat="server" />
<asp:CheckBox ID="Top" runat="server" Text="置顶" /> <asp:CheckBox ID="Bidding" runat="server" Text="竞价" />
<input type="button" value="搜索" onclick="location='?CID='+CityID.value+'&TID='+TypeID.value+'&IsUser='+IsUser.value+'&Top='+(document.getElementById('Top').checked?1:0)+'&Bidding='+(document.getElementById('Bidding').checked?1:0)+'&Key='+escape(Key.value)" />
</form>
<table border="1">
<tr><th>ID</th><th>标题</th><th>发布者</th><th>置顶/竞价</th><th>图片</th><th>有效期至</th><th>操作</th></tr>
<asp:Repeater ID="Admin_InfoRecycler_Repeater" runat="server"><ItemTemplate>
<tr><td><%#Eval("I_ID")%></td><td><%#Eval("I_Title")%></td><td><a href="?UserID=<%#Eval("U_ID")%>"><%#Eval("U_UserName")%></a></td>
<td><%#Eval("I_Top")%>/<%#Eval("I_Bidding")%> <%#Eval("I_BiddingStopDate", "{0:yyyy-MM-dd}")%></td><td><%#Eval("I_Pics")%></td><td><%#Eval("I_StopDate", "{0:yyyy-MM-dd}")%></td>
<td><a href="<%#PageUrl.Value%>&act=restore&ID=<%#Eval("I_ID")%>">还原</a> <a href="<%#PageUrl.Value%>&act=del&ID=<%#Eval("I_ID")%>" onclick="return confirm('彻底删除？')">彻底删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
<script type="text/javascript">
if (window.CreateSelect) $(function(){
	CreateSelect("CityList","CityID",$("#CityID").val(),0,"选择分站","","../ajax/City");
	CreateSelect("CategoryList","TypeID",$("#TypeID").val(),0,"选择分类","","../ajax/Category");
});
</script>
</body>
</html>
