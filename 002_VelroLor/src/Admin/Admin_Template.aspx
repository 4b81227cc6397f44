<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_Template" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>模板风格</title></head>
<body>
<p>模板风格 <a href="Admin_AdSize.aspx?Template=<%=ThisID%>">广告尺寸</a></p>
<asp:XmlDataSource ID="XmlDataSource1" runat="server" DataFile="~/Resource/Xml/template.xml" XPath="/*/template[@t_type='0']" EnableCaching="false" />
<form id="form1" runat="server">
选择模板：<asp:DropDownList ID="Template" runat="server" DataSourceID="XmlDataSource1" DataTextField="t_name" DataValueField="t_id" onchange="location='Admin_Template.aspx?ID='+this.value" />
<script type="text/javascript">document.getElementById('Template').value='<%=ThisID%>';</script>
<%=If(ThisID = T_DefaultID, "（默认模板）", "<a href=""?act=default&amp;ID=" & ThisID & """>设为默认</a> <a href=""?act=del&amp;ID=" & ThisID & """ onclick=""return confirm('删除该模板及其目录？')"">删除</a>")%>
<a href="?act=update&amp;ID=<%=ThisID%>" onclick="return confirm('把模板目录中的页面导入数据库？')">导入到数据库</a>
</form>
<form method="post" action="Admin_Template.aspx?act=edit&amp;ID=<%=ThisID%>">重命名：<input name="Edit_T_Name" /> <input type="submit" value="修改" /></form>
<h4>编辑页面模板</h4>
<ul>
<% For Each P As String In "index 首页|city 地区页|category 分类页|infolist 信息列表页|infosearch 信息搜索页|info 信息显示页|newslist 新闻列表页|newssearch 新闻搜索页|news 新闻显示页|infoadd1 信息发布选择页|infoadd 信息发布页|userreg 会员注册页|userregagreement 会员注册协议页|login 会员登陆页|forgetpwd 忘记密码页|alertlogin 弹出式登陆框|embedlogin 嵌入式登陆框|help 帮助中心|web 网址导航|weblist 网址导航列表|showerr 显示错误|headiframe 头部框架|useredit 用户资料修改页|userinfoedit 信息编辑页|comedit 商铺开通/编辑|admin_comedit 后台商铺编辑|admin_useredit 后台会员编辑页|admin_infoedit 后台信息编辑页".Split("|"c) %>
<li><a href="Admin_TemplateEdit.aspx?ID=<%=ThisID%>&amp;P=<%=P.Split(" "c)(0)%>"><%=P.Split(" "c)(1)%></a></li>
<% Next %>
</ul>
<form method="post" action="Admin_Template.aspx?act=add">
<h4>添加模板</h4>
名称 <input name="T_Name" /> 目录 Resource/Template/<input name="T_Folder" /> <input type="submit" value="添加" />
</form>
</body>
</html>
