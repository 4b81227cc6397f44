<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComProductCategory" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>产品分类<%= If(TID > 0, " (下级分类)", "") %></h3>
<form method="post" action="ComProductCategory.aspx?TID=<%= TID %>&amp;Act=edit">
<table>
<tr><th>名称</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="ProductCategoryRepeater" runat="server"><ItemTemplate>
<tr><td><input type="hidden" name="T_ID" value="<%# Eval("T_ID") %>" /><input type="text" name="T_Name_<%# Eval("T_ID") %>" value="<%# Eval("T_Name") %>" /></td>
<td><input type="text" name="T_OrderID_<%# Eval("T_ID") %>" value="<%# Eval("T_OrderID") %>" size="3" /></td>
<td><a href="ComProductCategory.aspx?TID=<%# Eval("T_ID") %>">下级分类</a> <a href="ComProductList.aspx?CTID=<%# Eval("T_ID") %>">查看产品</a> <a href="ComProductCategory.aspx?Act=del&amp;T_ID=<%# Eval("T_ID") %>" onclick="return confirm('分类中的产品将一起删除，确定吗？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form method="post" action="ComProductCategory.aspx?TID=<%= TID %>&amp;Act=add">
名称 <input type="text" name="T_Name" /> 排序 <input type="text" name="T_OrderID" value="0" size="3" /> <input type="submit" value="添加分类" />
</form>
</asp:Content>
