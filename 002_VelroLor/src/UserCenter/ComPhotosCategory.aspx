<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComPhotosCategory" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>相册分类<%= If(TID > 0, " (下级分类)", "") %></h3>
<form method="post" action="ComPhotosCategory.aspx?TID=<%= TID %>&amp;Act=edit">
<table>
<tr><th>名称</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="PhotosCategoryRepeater" runat="server"><ItemTemplate>
<tr><td><input type="hidden" name="T_ID" value="<%# Eval("T_ID") %>" /><input type="text" name="T_Name_<%# Eval("T_ID") %>" value="<%# Eval("T_Name") %>" /></td>
<td><input type="text" name="T_OrderID_<%# Eval("T_ID") %>" value="<%# Eval("T_OrderID") %>" size="3" /></td>
<td><a href="ComPhotosCategory.aspx?TID=<%# Eval("T_ID") %>">下级分类</a> <a href="ComPhotosList.aspx?TID=<%# Eval("T_ID") %>">查看图片</a> <a href="ComPhotosCategory.aspx?Act=del&amp;T_ID=<%# Eval("T_ID") %>" onclick="return confirm('分类中的图片将一起删除，确定吗？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form method="post" action="ComPhotosCategory.aspx?TID=<%= TID %>&amp;Act=add">
名称 <input type="text" name="T_Name" /> 排序 <input type="text" name="T_OrderID" value="0" size="3" /> <input type="submit" value="添加分类" />
</form>
</asp:Content>
