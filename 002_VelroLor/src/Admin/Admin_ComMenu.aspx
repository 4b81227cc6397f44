<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComMenu" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>商铺菜单</title></head>
<script runat="server">
    ' 栏目类型选项,选中当前值
    Function ColOptions(ByVal Cur As Object) As String
        Dim S As String = ""
        For Each V As String In New String() {"0|自定义链接", "index|首页", "product|产品", "news|新闻", "coupons|优惠券", "comments|点评", "message|留言", "photos|相册", "about|介绍", "contact|联系方式"}
            S &= "<option value=""" & V.Split("|"c)(0) & """" & If(V.Split("|"c)(0) = Cur & "", " selected=""selected""", "") & ">" & V.Split("|"c)(1) & "</option>"
        Next
        Return S
    End Function
</script>
<body>
<h3><a href="Admin_ComList.aspx">商铺管理</a> &gt; <asp:Label ID="Navigation" runat="server" /> &gt; <a href="Admin_ComMenu.aspx?ComID=<%= ComID %>">菜单管理</a></h3>
<form method="post" action="Admin_ComMenu.aspx?ComID=<%= ComID %>&amp;TID=<%= TID %>&amp;Act=edit">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>名称</th><th>栏目</th><th>自定义链接</th><th>打开方式</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="Repeater" runat="server"><ItemTemplate>
<tr><td><input type="hidden" name="T_ID" value="<%# Eval("T_ID") %>" /><input type="text" name="T_Name_<%# Eval("T_ID") %>" value="<%# Eval("T_Name") %>" /></td>
<td><select name="T_Selcoltype_<%# Eval("T_ID") %>"><%# ColOptions(Eval("T_Selcoltype")) %></select></td>
<td><input type="text" name="T_Url_<%# Eval("T_ID") %>" value="<%# Eval("T_Url") %>" /></td>
<td><select name="T_Target_<%# Eval("T_ID") %>"><option value="_blank">新窗口</option><option value="_self"<%# If(Eval("T_Target") & "" = "_self", " selected=""selected""", "") %>>本窗口</option></select></td>
<td><input type="text" name="T_OrderID_<%# Eval("T_ID") %>" value="<%# Eval("T_OrderID") %>" size="4" /></td>
<td><a href="Admin_ComMenu.aspx?ComID=<%= ComID %>&amp;TID=<%# Eval("T_ID") %>">子菜单</a>
<a href="Admin_ComMenu.aspx?ComID=<%= ComID %>&amp;TID=<%= TID %>&amp;Act=del&amp;T_ID=<%# Eval("T_ID") %>" onclick="return confirm('确定删除？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<h4>添加菜单</h4>
<form method="post" action="Admin_ComMenu.aspx?ComID=<%= ComID %>&amp;TID=<%= TID %>&amp;Act=add">
名称 <input type="text" name="T_Name" /> 栏目 <select name="T_Selcoltype"><%= ColOptions("index") %></select>
自定义链接 <input type="text" name="T_Url" /> <select name="T_Target"><option value="_blank">新窗口</option><option value="_self">本窗口</option></select>
排序 <input type="text" name="T_OrderID" value="0" size="4" /> <input type="submit" value="添加" />
</form>
</body>
</html>
