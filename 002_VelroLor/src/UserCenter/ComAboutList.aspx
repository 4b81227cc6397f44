<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComAboutList" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>商铺介绍</h3>
<form method="post" action="ComAboutList.aspx?Act=edit">
<table>
<tr><th>标题</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="AboutRepeater" runat="server"><ItemTemplate>
<tr><td><input type="hidden" name="A_ID" value="<%# Eval("A_ID") %>" /><input type="text" name="A_Title_<%# Eval("A_ID") %>" value="<%# Eval("A_Title") %>" /></td>
<td><input type="text" name="A_OrderID_<%# Eval("A_ID") %>" value="<%# Eval("A_OrderID") %>" size="3" /></td>
<td><a href="ComAbout.aspx?ID=<%# Eval("A_ID") %>">编辑内容</a> <a href="ComAboutList.aspx?Act=del&amp;A_ID=<%# Eval("A_ID") %>" onclick="return confirm('确定删除吗？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form method="post" action="ComAboutList.aspx?Act=add">
标题 <input type="text" name="A_Title" /> 排序 <input type="text" name="A_OrderID" value="0" size="3" /> <input type="submit" value="添加" />
</form>
<p><a href="ComAbout.aspx">添加介绍页</a></p>
</asp:Content>
