<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_WzLink" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>文字友情链接</title></head>
<body>
<p><a href="Admin_WzLink.aspx">文字友情链接</a><asp:Label ID="Navigation" runat="server" /> 分站：<% For Each N As System.Xml.XmlNode In VelroLor.Comm.YTGlobal.LoadCacheList("city").DocumentElement.SelectNodes("city[@c_pid='" & CID & "']") %><a href="?CID=<%=N.Attributes("c_id").Value%>"><%=N.Attributes("c_name").Value%></a> <% Next %></p>
<form method="post" action="Admin_WzLink.aspx?act=edit&amp;CID=<%=CID%>">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>名称</th><th>链接</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="WzLink_Repeater" runat="server"><ItemTemplate>
<tr><td><input type="hidden" name="L_ID" value="<%# Eval("L_ID") %>" /><input type="hidden" name="L_CityID_<%# Eval("L_ID") %>" value="<%# Eval("L_CityID") %>" /><input name="L_Name_<%# Eval("L_ID") %>" value="<%# Eval("L_Name") %>" /></td>
<td><input name="L_Url_<%# Eval("L_ID") %>" value="<%# Eval("L_Url") %>" size="40" /></td>
<td><input name="L_OrderID_<%# Eval("L_ID") %>" value="<%# Eval("L_OrderID") %>" size="4" /></td>
<td><a href="?act=del&amp;CID=<%# CID %>&amp;L_ID=<%# Eval("L_ID") %>" onclick="return confirm('删除该链接？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
<form method="post" action="Admin_WzLink.aspx?act=save&amp;CID=<%=CID%>">
<h4>添加文字链接</h4>
<input type="hidden" name="L_ID" value="0" />
名称 <input name="L_Name" /> 链接 <input name="L_Url" value="http://" size="40" /> 排序 <input name="L_OrderID" value="0" size="4" />
<input type="submit" value="添加" />
</form>
</body>
</html>
