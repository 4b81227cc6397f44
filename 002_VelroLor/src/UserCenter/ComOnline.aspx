<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComOnline" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>在线客服</h3>
<form method="post" action="ComOnline.aspx?Act=edit">
<table>
<tr><th>名称</th><th>号码</th><th>类型</th><th>操作</th></tr>
<asp:Repeater ID="OnlineRepeater" runat="server"><ItemTemplate>
<tr><td><input type="hidden" name="O_ID" value="<%# Eval("O_ID") %>" /><input type="text" name="O_Name_<%# Eval("O_ID") %>" value="<%# Eval("O_Name") %>" /></td>
<td><input type="text" name="O_Uin_<%# Eval("O_ID") %>" value="<%# Eval("O_Uin") %>" /></td>
<td><select name="O_Type_<%# Eval("O_ID") %>"><option value="0">QQ</option><option value="1"<%# If(Eval("O_Type").ToString = "1", " selected=""selected""", "") %>>阿里旺旺</option><option value="2"<%# If(Eval("O_Type").ToString = "2", " selected=""selected""", "") %>>MSN</option></select></td>
<td><a href="ComOnline.aspx?Act=del&amp;O_ID=<%# Eval("O_ID") %>" onclick="return confirm('确定删除吗？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form method="post" action="ComOnline.aspx?Act=add">
名称 <input type="text" name="O_Name" /> 号码 <input type="text" name="O_Uin" /> <select name="O_Type"><option value="0">QQ</option><option value="1">阿里旺旺</option><option value="2">MSN</option></select> <input type="submit" value="添加" />
</form>
</asp:Content>
