<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_InfoList" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>信息管理</title>
<script type="text/javascript" src="../js/jquery.js"></script>
<script type="text/javascript" src="../js/CreateSelect.js"></script>
</head>
<body>
<p>信息管理 <a href="Admin_InfoRecycler.aspx">信息回收站</a></p>
<form id="form1" runat="server">
<asp:HiddenField ID="PageUrl" runat="server" />
<span id="CityList"><asp:HiddenField ID="CityID" runat="server" /></span>
<span id="CategoryList"><asp:HiddenField ID="TypeID" runat="server" /></span>
状态 <asp:DropDownList ID="Mark" runat="server"><asp:ListItem Value="0">全部</asp:ListItem><asp:ListItem Value="1">未审核</asp:ListItem><asp:ListItem Value="2">已审核</asp:ListItem></asp:DropDownList>
发布者 <asp:DropDownList ID="isUser" runat="server"><asp:ListItem Value="0">全部</asp:ListItem><asp:ListItem Value="1">游客</asp:ListItem><asp:ListItem Value="2">会员</asp:ListItem></asp:DropDownList>
标题 <asp:TextBox ID="Key" runat="server" />
<asp:CheckBox ID="Top" runat="server" Text="置顶" /> <asp:CheckBox ID="Bidding" runat="server" Text="竞价" />
<input type="button" value="搜索" onclick="location='?CID='+CityID.value+'&TID='+TypeID.value+'&Mark='+Mark.value+'&IsUser='+isUser.value+'&Top='+(document.getElementById('Top').checked?1:0)+'&Bidding='+(document.getElementById('Bidding').checked?1:0)+'&Key='+escape(Key.value)" />
<table border="1">
<tr><th>ID</th><th>标题</th><th>分类</th><th>发布者</th><th>发布时间</th><th>IP</th><th>置顶/竞价</th><th>图片</th><th>审核</th><th>有效期至</th><th>操作</th></tr>
<asp:Repeater ID="Admin_InfoList_Repeater" runat="server"><ItemTemplate>
<tr><td><%#Eval("I_ID")%><input type="hidden" name="ID" value="<%#Eval("I_ID")%>" /></td>
<td><a href="../Info.aspx?ID=<%#Eval("I_ID")%>" target="_blank"><%#Eval("I_Title")%></a></td>
<td><a href="?TID=<%#Eval("I_CategoryID")%>"><%#Eval("T_Name")%></a></td><td><a href="?UserID=<%#Eval("U_ID")%>"><%#Eval("U_UserName")%></a></td>
<td><%#Eval("I_StartDate")%></td><td><%#Eval("I_IP")%></td><td><%#Eval("I_Top")%>/<%#Eval("I_Bidding")%> <%#Eval("I_BiddingStopDate", "{0:yyyy-MM-dd}")%></td><td><%#Eval("I_Pics")%></td>
<td><input type="checkbox" name="Mark_<%#Eval("I_ID")%>" value="1" <%#If(Eval("I_Mark") = 1, "checked", "")%> /></td>
<td><input name="StopDate_<%#Eval("I_ID")%>" value="<%#Eval("I_StopDate", "{0:yyyy-MM-dd}")%>" size="10" /></td>
<td><a href="Admin_InfoEdit.aspx?ID=<%#Eval("I_ID")%>">编辑</a> <a href="Admin_InfoCharges.aspx?ID=<%#Eval("I_ID")%>">增值</a> <a href="Admin_InfoCommentsList.aspx?I_ID=<%#Eval("I_ID")%>">评论</a> <a href="<%#PageUrl.Value%>&act=del&ID=<%#Eval("I_ID")%>" onclick="return confirm('放入回收站？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存审核与有效期" onclick="this.form.action=PageUrl.value+'&act=save'" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
<script type="text/javascript">
if (window.CreateSelect) $(function(){
	CreateSelect("CityList","CityID",$("#CityID").val(),0,"选择分站","","../ajax/City");
	CreateSelect("CategoryList","TypeID",$("#TypeID").val(),0,"选择分类","","../ajax/Category");
});
</script>
</body>
</html>
