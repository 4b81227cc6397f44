<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComAdList" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>商铺广告</h3>
<form method="get" action="ComAdList.aspx"><input type="hidden" name="act" value="del" />
<table>
<tr><th></th><th>标题</th><th>操作</th></tr>
<asp:Repeater ID="ComAd_Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%# Eval("A_ID") %>" /></td><td><%# Eval("A_Title") %></td>
<td><a href="<%# String.Format(EditUrl, Eval("A_ID")) %>">修改</a> <a href="<%# String.Format(DelUrl, Eval("A_ID")) %>" onclick="return confirm('确定删除吗？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" onclick="return confirm('确定删除吗？');" /> <a href="ComAd.aspx">添加广告</a>
</form>
</asp:Content>
