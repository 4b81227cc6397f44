<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_CommonTel" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>常用电话</title></head>
<body>
<p><a href="Admin_CommonTel.aspx">常用电话</a> <%=If(CID > 0, "&gt; " & VelroLor.Comm.YTGlobal.LoadCacheList("city").DocumentElement.SelectSingleNode("city[@c_id='" & CID & "']").Attributes("c_name").Value, "")%> 分站：<% For Each N As System.Xml.XmlNode In VelroLor.Comm.YTGlobal.LoadCacheList("city").DocumentElement.SelectNodes("city[@c_pid='" & CID & "']") %><a href="?CID=<%=N.Attributes("c_id").Value%>"><%=N.Attributes("c_name").Value%></a> <% Next %></p>
<form method="post" action="Admin_CommonTel.aspx?act=save&amp;CID=<%=CID%>">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>名称</th><th>电话</th><th>颜色</th><th>置顶</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="CommonTel_Repeater" runat="server"><ItemTemplate>
<tr><td><input type="hidden" name="C_ID" value="<%# Eval("C_ID") %>" /><input name="C_Name_<%# Eval("C_ID") %>" value="<%# Eval("C_Name") %>" /></td>
<td><input name="C_Tel_<%# Eval("C_ID") %>" value="<%# Eval("C_Tel") %>" /></td>
<td><input name="C_Color_<%# Eval("C_ID") %>" value="<%# Eval("C_Color") %>" size="8" /></td>
<td><input type="checkbox" name="C_Top_<%# Eval("C_ID") %>" value="1" <%# If(VelroLor.Comm.YTGlobal.Strint(Eval("C_Top")) = 1, "checked=""checked""", "") %> /></td>
<td><input name="C_OrderID_<%# Eval("C_ID") %>" value="<%# Eval("C_OrderID") %>" size="4" /></td>
<td><a href="?act=del&amp;CID=<%# CID %>&amp;C_ID=<%# Eval("C_ID") %>" onclick="return confirm('删除？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
<form method="post" action="Admin_CommonTel.aspx?act=add&amp;CID=<%=CID%>">
<h4>添加常用电话</h4>
名称 <input name="C_Name" /> 电话 <input name="C_Tel" /> 颜色 <input name="C_Color" size="8" /> <label><input type="checkbox" name="C_Top" value="1" />置顶</label> 排序 <input name="C_OrderID" value="0" size="4" />
<input type="submit" value="添加" />
</form>
</body>
</html>
