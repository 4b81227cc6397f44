<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComPhotosList" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>商铺图片</title></head>
<body>
<h3><a href="Admin_ComList.aspx">商铺管理</a> &gt; <asp:Label ID="Navigation" runat="server" /> 图片管理</h3>
<form id="form1" runat="server">
<asp:HiddenField ID="CategoryID" runat="server" />
<asp:TextBox ID="Key" runat="server" />
<input type="button" value="搜索" onclick="location='?ComID=<%= ComID %>&amp;TID='+document.getElementById('CategoryID').value+'&amp;key='+escape(document.getElementById('Key').value);" />
</form>
<form method="get" action="Admin_ComPhotosList.aspx" onsubmit="return confirm('确定删除选中的图片？');">
<input type="hidden" name="act" value="del" /><input type="hidden" name="ComID" value="<%= ComID %>" /><input type="hidden" name="TID" value="<%= TID %>" />
<table border="1" cellspacing="0" cellpadding="3">
<tr><th></th><th>图片</th><th>标题</th><th>操作</th></tr>
<asp:Repeater ID="Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%# Eval("P_ID") %>" /></td><td><img src="../<%# Eval("P_Pic") %>" width="80" alt="" /></td><td><%# Eval("P_Title") %></td>
<td><a href="Admin_ComPhotos.aspx?ID=<%# Eval("P_ID") %>">编辑</a>
<a href="Admin_ComPhotosList.aspx?act=del&amp;ComID=<%= ComID %>&amp;TID=<%= TID %>&amp;ID=<%# Eval("P_ID") %>" onclick="return confirm('确定删除？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<asp:Table ID="Table1" runat="server"><asp:TableRow><asp:TableCell><input type="submit" value="删除选中" /></asp:TableCell></asp:TableRow></asp:Table>
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
