<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComProductList" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>商铺产品</h3>
<form method="get" action="ComProductList.aspx"><input type="hidden" name="TID" value="<%= CategoryID %>" /><input type="hidden" name="CTID" value="<%= ComCategoryID %>" /><input type="text" name="key" value="<%= Key %>" onfocus="if(this.value=='请输入ID或关键词均可搜索')this.value='';" /> <input type="submit" value="搜索" /></form>
<form method="get" action="ComProductList.aspx"><input type="hidden" name="act" value="del" />
<table>
<tr><th></th><th>ID</th><th>名称</th><th>操作</th></tr>
<asp:Repeater ID="ComProduct_Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%# Eval("P_ID") %>" /></td><td><%# Eval("P_ID") %></td><td><a href="<%# String.Format(ShowUrl, Eval("P_ID")) %>" target="_blank"><%# Eval("P_Name") %></a></td>
<td><a href="<%# String.Format(EditUrl, Eval("P_ID")) %>">修改</a> <a href="<%# String.Format(DelUrl, Eval("P_ID")) %>" onclick="return confirm('确定删除吗？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" onclick="return confirm('确定删除吗？');" /> <a href="ComProduct.aspx">添加产品</a>
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</asp:Content>
