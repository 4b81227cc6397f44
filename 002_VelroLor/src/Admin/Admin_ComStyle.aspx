<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComStyle" %>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>商铺风格</title></head>
<body>
<p>商铺风格（商铺频道、商铺大全、产品、优惠券页面）</p>
<asp:XmlDataSource ID="XmlDataSource1" runat="server" DataFile="~/Resource/Xml/template.xml" XPath="/*/template[@t_type='1']" EnableCaching="false" />
<form id="form1" runat="server">
选择风格：<asp:DropDownList ID="Template" runat="server" DataSourceID="XmlDataSource1" DataTextField="t_name" DataValueField="t_id" onchange="location='Admin_ComStyle.aspx?ID='+this.value" />
<script type="text/javascript">document.getElementById('Template').value='<%=ThisID%>';</script>
<%=If(ThisID = T_DefaultID, "（默认风格）", "<a href=""?act=default&amp;ID=" & ThisID & """>设为默认</a> <a href=""?act=del&amp;ID=" & ThisID & """ onclick=""return confirm('删除该风格及其目录？')"">删除</a>")%>
<a href="?act=update&amp;ID=<%=ThisID%>" onclick="return confirm('把风格目录中的页面导入数据库？')">导入到数据库</a>
</form>
<form method="post" action="Admin_ComStyle.aspx?act=edit&amp;ID=<%=ThisID%>">重命名：<input name="Edit_T_Name" /> <input type="submit" value="修改" /></form>
<h4>编辑页面</h4>
<ul>
<% For Each P As String In "company 首页|comlist 商铺列表页|comproductlist 产品列表页|comproduct 产品首页|comcouponslist 优惠券列表页".Split("|"c) %>
<li><a href="Admin_ComStyleEdit.aspx?ID=<%=ThisID%>&amp;P=<%=P.Split(" "c)(0)%>"><%=P.Split(" "c)(1)%></a></li>
<% Next %>
</ul>
<form method="post" action="Admin_ComStyle.aspx?act=add">
<h4>添加风格</h4>
名称 <input name="T_Name" /> 目录 Resource/ComStyle/<input name="T_Folder" /> <input type="submit" value="添加" />
</form>
</body>
</html>
