<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComProductList" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>产品管理</title></head>
<body>
<h3><a href="Admin_ComList.aspx">商铺管理</a> &gt; <asp:Label ID="Navigation" runat="server" /> 产品管理</h3>
<form id="form1" runat="server">
<asp:HiddenField ID="CategoryID" runat="server" />
<asp:CheckBox ID="Tj" runat="server" Text="推荐" />
<asp:TextBox ID="Key" runat="server" />
<input type="button" value="搜索" onclick="location='?ComID=<%= ComID %>&amp;TID='+document.getElementById('CategoryID').value+'&amp;Tj='+(document.getElementById('Tj').checked?1:0)+'&amp;key='+escape(document.getElementById('Key').value);" />
</form>
<form method="get" action="Admin_ComProductList.aspx" onsubmit="return confirm('确定删除选中的产品？');">
<input type="hidden" name="act" value="del" /><input type="hidden" name="ComID" value="<%= ComID %>" />
<table border="1" cellspacing="0" cellpadding="3">
<tr><th></th><th>ID</th><th>产品名称</th><th>商铺</th><th>操作</th></tr>
<asp:Repeater ID="Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%# Eval("P_ID") %>" /></td><td><%# Eval("P_ID") %></td>
<td><a href="../Company/Product.aspx?ID=<%# Eval("P_ID") %>&amp;ComID=<%# Eval("P_ComID") %>" target="_blank"><%# Eval("P_Name") %></a></td>
<td><a href="Admin_ComProductList.aspx?ComID=<%# Eval("P_ComID") %>"><%# Eval("U_ComName") %></a></td>
<td><a href="Admin_ComProduct.aspx?ID=<%# Eval("P_ID") %>">编辑</a>
<a href="Admin_ComProductOrder.aspx?PID=<%# Eval("P_ID") %>">订单</a>
<a href="Admin_ComProductList.aspx?act=del&amp;ComID=<%= ComID %>&amp;ID=<%# Eval("P_ID") %>" onclick="return confirm('确定删除？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
