<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComPhotosList" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>商铺相册</h3>
<form method="get" action="ComPhotosList.aspx"><input type="hidden" name="TID" value="<%= TID %>" /><input type="text" name="key" value="<%= Key %>" onfocus="if(this.value=='请输入ID或关键词均可搜索')this.value='';" /> <input type="submit" value="搜索" /></form>
<form method="get" action="ComPhotosList.aspx"><input type="hidden" name="act" value="del" />
<table>
<tr><th></th><th>图片</th><th>标题</th><th>操作</th></tr>
<asp:Repeater ID="ComPhotos_Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%# Eval("P_ID") %>" /></td><td><img src="/<%# Eval("P_Pic") %>" alt="" height="40" /></td><td><a href="<%# String.Format(ShowUrl, Eval("P_ID")) %>" target="_blank"><%# Eval("P_Title") %></a></td>
<td><a href="<%# String.Format(EditUrl, Eval("P_ID")) %>">修改</a> <a href="<%# String.Format(DelUrl, Eval("P_ID")) %>" onclick="return confirm('确定删除吗？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" onclick="return confirm('确定删除吗？');" /> <a href="ComPhotos.aspx">添加图片</a>
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</asp:Content>
