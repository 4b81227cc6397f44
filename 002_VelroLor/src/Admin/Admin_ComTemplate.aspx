<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComTemplate" %>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>商铺模板</title></head>
<body>
<p>商铺模板 <a href="Admin_AddComTemplate.aspx">添加模板</a></p>
<form id="form1" runat="server">
选择模板：<asp:DropDownList ID="ComTemplate" runat="server" DataTextField="C_Name" DataValueField="C_ID" onchange="location='Admin_ComTemplate.aspx?ID='+this.value" />
<%=If(ThisID = DefaultID, "（默认模板）", "")%>
<asp:Button ID="SetDefaultTemplate" runat="server" Text="设为默认" />
<asp:Button ID="DelTemplate" runat="server" Text="删除" OnClientClick="return confirm('删除该模板及其目录？')" />
<a href="Admin_AddComTemplate.aspx?ID=<%=ThisID%>">修改名称、目录和价格</a>
</form>
<h4>编辑页面</h4>
<ul>
<% For Each P As String In "index 首页|about 公司简介|contact 联系我们|productlist 产品列表|product 产品显示|productorder 产品订单|newslist 新闻列表|news 新闻显示|couponslist 优惠券列表|coupons 优惠券显示|photoslist 相册列表|photos 相册显示|message 留言|comments 点评".Split("|"c) %>
<li><a href="Admin_ComTemplateEdit.aspx?ID=<%=ThisID%>&amp;P=<%=P.Split(" "c)(0)%>"><%=P.Split(" "c)(1)%></a></li>
<% Next %>
</ul>
</body>
</html>
