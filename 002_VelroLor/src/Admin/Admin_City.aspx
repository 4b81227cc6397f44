<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_City" %>
<script runat="server">
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        VelroLor.Comm.YTGlobal.LoadCacheList("template") 'Template_XmlDataSource 读的 XML 文件由缓存列表生成
        MyBase.OnInit(e)
    End Sub
</script>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>地区分类</title></head>
<body>
<h3><a href="Admin_City.aspx">地区分类</a><asp:Label ID="Navigation" runat="server" /></h3>
<asp:XmlDataSource ID="Template_XmlDataSource" runat="server" DataFile="~/Resource/Xml/template.xml" XPath="/*/template[@t_type='0']" EnableCaching="false" />
<form method="post" action="Admin_City.aspx?Act=edit">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>ID</th><th>名称</th><th>排序</th><th>域名</th><th>模板</th><th>首页模板</th><th>开启</th><th>热门</th><th>首字母</th><th>颜色</th><th>操作</th></tr>
<asp:Repeater ID="CityRepeater" runat="server"><ItemTemplate>
<tr><td><%# Eval("C_ID") %><input type="hidden" name="C_ID" value="<%# Eval("C_ID") %>" /></td>
<td><input name="C_Name" value="<%# Eval("C_Name") %>" size="10" /></td>
<td><input name="C_OrderID" value="<%# Eval("C_OrderID") %>" size="3" /></td>
<td><input name="C_Domain" value="<%# Eval("C_Domain") %>" size="14" /></td>
<td><select name="C_Template"><option value="0">默认上级</option><asp:Repeater runat="server" DataSource='<%# VelroLor.Comm.YTGlobal.LoadCacheList("template").DocumentElement.SelectNodes("template[@t_type=0]") %>'><ItemTemplate><option value="<%# XPath("@t_id") %>"<%# If(XPath("@t_id") = DataBinder.Eval(Container.NamingContainer.NamingContainer, "DataItem.C_Template"), " selected", "") %>><%# XPath("@t_name") %></option></ItemTemplate></asp:Repeater></select></td>
<td><select name="C_IndexTemplate"><option value="0">默认上级</option><asp:Repeater runat="server" DataSource='<%# VelroLor.Comm.YTGlobal.LoadCacheList("template").DocumentElement.SelectNodes("template[@t_type=0]") %>'><ItemTemplate><option value="<%# XPath("@t_id") %>"<%# If(XPath("@t_id") = DataBinder.Eval(Container.NamingContainer.NamingContainer, "DataItem.C_IndexTemplate"), " selected", "") %>><%# XPath("@t_name") %></option></ItemTemplate></asp:Repeater></select></td>
<td><input type="checkbox" name="C_Mark_<%# Eval("C_ID") %>" value="1"<%# If(Eval("C_Mark") = "1", " checked", "") %> /></td>
<td><input type="checkbox" name="C_Hot_<%# Eval("C_ID") %>" value="1"<%# If(Eval("C_Hot") = "1", " checked", "") %> /></td>
<td><input name="C_Zm" value="<%# Eval("C_Zm") %>" size="2" /></td>
<td><input name="C_Color" value="<%# Eval("C_Color") %>" size="7" /></td>
<td><a href="Admin_City.aspx?CID=<%# Eval("C_ID") %>">下级地区</a> <a href="Admin_City.aspx?Act=del&amp;C_ID=<%# Eval("C_ID") %>" onclick="return confirm('删除该地区及其下级地区、信息、新闻、广告、链接和管理员？')">删除</a></td></tr>
<tr><td></td><td colspan="10">分站名称<input name="C_WebSet_0" value="<%# Eval("C_WebSet_0") %>" size="8" /> 标题<input name="C_WebSet_1" value="<%# Eval("C_WebSet_1") %>" size="8" /> 描述<input name="C_WebSet_2" value="<%# Eval("C_WebSet_2") %>" size="8" /> 关键词<input name="C_WebSet_3" value="<%# Eval("C_WebSet_3") %>" size="8" /> Logo<input name="C_WebSet_4" value="<%# Eval("C_WebSet_4") %>" size="8" />
ICP<input name="C_WebSet_5" value="<%# Eval("C_WebSet_5") %>" size="8" /> 邮箱<input name="C_WebSet_6" value="<%# Eval("C_WebSet_6") %>" size="8" /> 电话<input name="C_WebSet_7" value="<%# Eval("C_WebSet_7") %>" size="8" /> QQ<input name="C_WebSet_8" value="<%# Eval("C_WebSet_8") %>" size="8" /> 地址<input name="C_WebSet_9" value="<%# Eval("C_WebSet_9") %>" size="8" /></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form id="YTForm" runat="server" onsubmit="this.action='Admin_City.aspx?Act=add&amp;'+location.search.substring(1)">
<h4>添加地区</h4>
<table border="1" cellspacing="0" cellpadding="3">
<tr><td>名称</td><td><input name="C_Name" /> 排序 <input name="C_OrderID" value="0" size="3" /> 首字母 <input name="C_Zm" size="2" /> 颜色 <input name="C_Color" size="7" />
<label><input type="checkbox" name="C_Mark" value="1" checked />开启</label> <label><input type="checkbox" name="C_Hot" value="1" />热门</label></td></tr>
<tr><td>域名</td><td><input name="C_Domain" size="30" /></td></tr>
<tr><td>模板</td><td><asp:DropDownList ID="C_Template_0" runat="server" DataSourceID="Template_XmlDataSource" DataTextField="t_name" DataValueField="t_id" AppendDataBoundItems="true"><asp:ListItem Value="0">默认上级</asp:ListItem></asp:DropDownList>
首页模板 <asp:DropDownList ID="C_IndexTemplate_0" runat="server" DataSourceID="Template_XmlDataSource" DataTextField="t_name" DataValueField="t_id" AppendDataBoundItems="true"><asp:ListItem Value="0">默认上级</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>分站设置</td><td>名称<input name="C_WebSet_0" size="8" /> 标题<input name="C_WebSet_1" size="8" /> 描述<input name="C_WebSet_2" size="8" /> 关键词<input name="C_WebSet_3" size="8" /> Logo<input name="C_WebSet_4" size="8" /><br />
ICP<input name="C_WebSet_5" size="8" /> 邮箱<input name="C_WebSet_6" size="8" /> 电话<input name="C_WebSet_7" size="8" /> QQ<input name="C_WebSet_8" size="8" /> 地址<input name="C_WebSet_9" size="8" /></td></tr>
</table>
<input type="submit" value="添加" />
</form>
</body>
</html>
