<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComNewsList" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>新闻管理</title></head>
<body>
<h3><a href="Admin_ComList.aspx">商铺管理</a> &gt; <asp:Label ID="Navigation" runat="server" /> 新闻管理</h3>
<form method="get" action="Admin_ComNewsList.aspx">
<input type="hidden" name="ComID" value="<%= ComID %>" />
<input type="text" name="key" value="<%= Key %>" onfocus="if(this.value=='请输入ID或关键词均可搜索')this.value='';" /> <input type="submit" value="搜索" />
</form>
<form method="get" action="Admin_ComNewsList.aspx" onsubmit="return confirm('确定删除选中的新闻？');">
<input type="hidden" name="act" value="del" /><input type="hidden" name="ComID" value="<%= ComID %>" />
<table border="1" cellspacing="0" cellpadding="3">
<tr><th></th><th>ID</th><th>标题</th><th>商铺</th><th>操作</th></tr>
<asp:Repeater ID="Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%# Eval("N_ID") %>" /></td><td><%# Eval("N_ID") %></td>
<td><a href="../Company/News.aspx?ID=<%# Eval("N_ID") %>&amp;ComID=<%# Eval("N_ComID") %>" target="_blank"><%# Eval("N_Title") %></a></td>
<td><a href="Admin_ComNewsList.aspx?ComID=<%# Eval("N_ComID") %>"><%# Eval("U_ComName") %></a></td>
<td><a href="Admin_ComNews.aspx?ID=<%# Eval("N_ID") %>">编辑</a>
<a href="Admin_ComNewsList.aspx?act=del&amp;ComID=<%= ComID %>&amp;ID=<%# Eval("N_ID") %>" onclick="return confirm('确定删除？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
