<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComMessage" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>商铺留言</title></head>
<body>
<h3><a href="Admin_ComList.aspx">商铺管理</a> &gt; <asp:Label ID="Navigation" runat="server" /> 留言管理</h3>
<form method="get" action="Admin_ComMessage.aspx" onsubmit="return confirm('确定删除选中的留言？');">
<input type="hidden" name="act" value="del" /><input type="hidden" name="ComID" value="<%= ComID %>" />
<table border="1" cellspacing="0" cellpadding="3">
<tr><th></th><th>留言</th><th>联系方式</th><th>时间</th><th>回复</th><th>操作</th></tr>
<asp:Repeater ID="Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%# Eval("M_ID") %>" /></td><td><%# Eval("M_Message") %></td><td><%# Eval("M_Contact") %></td><td><%# Eval("M_MessageDate") %></td>
<td><%# Eval("M_Reply") %> <%# Eval("M_ReplyDate") %></td>
<td><a href="#reply" onclick="document.getElementById('M_ID').value='<%# Eval("M_ID") %>';">回复</a>
<a href="Admin_ComMessage.aspx?act=del&amp;ComID=<%= ComID %>&amp;ID=<%# Eval("M_ID") %>" onclick="return confirm('确定删除？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
<a name="reply"></a>
<form id="YTForm" runat="server">
<asp:HiddenField ID="M_ID" runat="server" />
<asp:Table ID="Table1" runat="server">
<asp:TableRow><asp:TableCell>回复内容</asp:TableCell><asp:TableCell><asp:TextBox ID="M_Reply" runat="server" TextMode="MultiLine" Columns="50" Rows="4" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell></asp:TableCell><asp:TableCell><asp:Button ID="Button1" runat="server" Text="回复" /></asp:TableCell></asp:TableRow>
</asp:Table>
</form>
</body>
</html>
