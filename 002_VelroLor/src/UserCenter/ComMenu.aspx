<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComMenu" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<script runat="server">
Function Opt(ByVal V As Object, ByVal Value As String, ByVal Text As String) As String
    Return "<option value=""" & Value & """" & If(V.ToString = Value, " selected=""selected""", "") & ">" & Text & "</option>"
End Function
Function Opts(ByVal V As Object) As String
    Return Opt(V, "index", "首页") & Opt(V, "about", "商铺介绍") & Opt(V, "product", "产品") & Opt(V, "news", "新闻") & Opt(V, "coupons", "优惠券") & Opt(V, "comments", "点评") & Opt(V, "message", "留言") & Opt(V, "photos", "相册") & Opt(V, "contact", "联系我们") & Opt(V, "0", "其他链接")
End Function
</script>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>导航菜单<%= If(TID > 0, " (下级菜单)", "") %></h3>
<form method="post" action="ComMenu.aspx?TID=<%= TID %>&amp;Act=edit">
<table>
<tr><th>名称</th><th>排序</th><th>打开方式</th><th>栏目</th><th>链接(其他链接时)</th><th>操作</th></tr>
<asp:Repeater ID="MenuRepeater" runat="server"><ItemTemplate>
<tr><td><input type="hidden" name="T_ID" value="<%# Eval("T_ID") %>" /><input type="text" name="T_Name_<%# Eval("T_ID") %>" value="<%# Eval("T_Name") %>" /></td>
<td><input type="text" name="T_OrderID_<%# Eval("T_ID") %>" value="<%# Eval("T_OrderID") %>" size="3" /></td>
<td><select name="T_Target_<%# Eval("T_ID") %>"><%# Opt(Eval("T_Target"), "_self", "本窗口") & Opt(Eval("T_Target"), "_blank", "新窗口") %></select></td>
<td><select name="T_Selcoltype_<%# Eval("T_ID") %>"><%# Opts(Eval("T_Selcoltype")) %></select></td>
<td><input type="text" name="T_Url_<%# Eval("T_ID") %>" value="<%# If(Eval("T_Selcoltype").ToString = "0", Eval("T_Url"), "") %>" /></td>
<td><a href="ComMenu.aspx?TID=<%# Eval("T_ID") %>">下级菜单</a> <a href="ComMenu.aspx?Act=del&amp;T_ID=<%# Eval("T_ID") %>" onclick="return confirm('确定删除吗？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form method="post" action="ComMenu.aspx?TID=<%= TID %>&amp;Act=add">
名称 <input type="text" name="T_Name" /> 排序 <input type="text" name="T_OrderID" value="0" size="3" />
<select name="T_Target"><option value="_self">本窗口</option><option value="_blank">新窗口</option></select>
<select name="T_Selcoltype"><%= Opts("") %></select> 链接 <input type="text" name="T_Url" />
<input type="submit" value="添加菜单" />
</form>
</asp:Content>
