<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComNewsList" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>商铺新闻</h3>
<form method="get" action="ComNewsList.aspx"><input type="hidden" name="TID" value="<%= TID %>" /><input type="text" name="key" value="<%= Key %>" onfocus="if(this.value=='请输入ID或关键词均可搜索')this.value='';" /> <input type="submit" value="搜索" /></form>
<form method="get" action="ComNewsList.aspx"><input type="hidden" name="act" value="del" />
<table>
<tr><th></th><th>ID</th><th>标题</th><th>操作</th></tr>
<asp:Repeater ID="ComNews_Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="TID" value="<%# Eval("N_ID") %>" /></td><td><%# Eval("N_ID") %></td><td><a href="<%# String.Format(ShowUrl, Eval("N_ID")) %>" target="_blank"><%# Eval("N_Title") %></a></td>
<td><a href="<%# String.Format(EditUrl, Eval("N_ID")) %>">修改</a> <a href="<%# String.Format(DelUrl, Eval("N_ID")) %>" onclick="return confirm('确定删除吗？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" onclick="return confirm('确定删除吗？');" /> <a href="ComNews.aspx">添加新闻</a>
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</asp:Content>
