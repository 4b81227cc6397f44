<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_Industry" %>
<% Dim IID As Integer = VelroLor.Comm.YTGlobal.Strint(Request.QueryString("IID")) %>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>行业分类</title></head>
<body>
<h3><a href="Admin_Industry.aspx">行业分类</a><asp:Label ID="Navigation" runat="server" /></h3>
<form method="post" action="Admin_Industry.aspx?Act=edit&amp;IID=<%= IID %>">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>ID</th><th>名称</th><th>排序</th><th>点评项目(逗号分隔)</th><th>操作</th></tr>
<asp:Repeater ID="IndustryRepeater" runat="server"><ItemTemplate>
<tr><td><%# XPath("@i_id") %><input type="hidden" name="I_ID" value="<%# XPath("@i_id") %>" /></td>
<td><input name="I_Name_<%# XPath("@i_id") %>" value="<%# XPath("@i_name") %>" /></td>
<td><input name="I_OrderID_<%# XPath("@i_id") %>" value="<%# XPath("@i_orderid") %>" size="4" /></td>
<td><input name="I_Comments_<%# XPath("@i_id") %>" value="<%# XPath("@i_comments") %>" size="30" /></td>
<td><a href="Admin_Industry.aspx?IID=<%# XPath("@i_id") %>">子行业</a> <a href="Admin_Industry.aspx?Act=del&amp;I_ID=<%# XPath("@i_id") %>" onclick="return confirm('删除该行业、子行业及其下的商铺？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form method="post" action="Admin_Industry.aspx?Act=add&amp;IID=<%= IID %>">
<h4>添加行业</h4>
<input type="hidden" name="CountRows" value="2" />
<% For i As Integer = 0 To 2 %>
名称 <input name="Name_<%= i %>" /> 排序 <input name="OrderID_<%= i %>" value="0" size="4" /> 点评项目 <input name="Comments_<%= i %>" size="30" /><br />
<% Next %>
<input type="submit" value="添加" />
</form>
</body>
</html>
