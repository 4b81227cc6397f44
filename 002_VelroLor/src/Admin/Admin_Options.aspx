<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_Options" %>
<script runat="server">
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        VelroLor.Comm.YTGlobal.LoadCacheList("options") 'XmlDataSource1 读的 XML 文件由缓存列表生成
        MyBase.OnInit(e)
    End Sub
</script>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>自定义选项</title></head>
<body>
<h3>自定义选项</h3>
<asp:XmlDataSource ID="XmlDataSource1" runat="server" DataFile="~/Resource/Xml/options.xml" XPath="/*/options[@o_pid='0']" EnableCaching="false" />
<form method="post" action="Admin_Options.aspx?act=edit">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>ID</th><th>选项组</th><th>操作</th></tr>
<asp:Repeater ID="Admin_Options_Repeater" runat="server" DataSourceID="XmlDataSource1"><ItemTemplate>
<tr><td><%# XPath("@o_id") %><input type="hidden" name="O_ID" value="<%# XPath("@o_id") %>" /></td>
<td><input name="O_Name_<%# XPath("@o_id") %>" value="<%# XPath("@o_name") %>" /></td>
<td><a href="Admin_Options1.aspx?OID=<%# XPath("@o_id") %>">选项值</a> <a href="Admin_Options.aspx?act=del&amp;O_ID=<%# XPath("@o_id") %>" onclick="return confirm('删除该选项组及其选项值？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form method="post" action="Admin_Options.aspx?act=add">
添加选项组：<input name="Name_0" /> <input type="submit" value="添加" />
</form>
</body>
</html>
