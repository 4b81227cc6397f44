<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_ComList" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>商铺管理</title></head>
<body>
<h3>商铺管理</h3>
<form id="form1" runat="server">
<asp:HiddenField ID="IndustryID" runat="server" />
<asp:DropDownList ID="ComMark" runat="server">
<asp:ListItem Value="0">全部商铺</asp:ListItem>
<asp:ListItem Value="1">待审核</asp:ListItem>
<asp:ListItem Value="2">已审核</asp:ListItem>
</asp:DropDownList>
<asp:DropDownList ID="ComDomainMark" runat="server">
<asp:ListItem Value="0">全部域名</asp:ListItem>
<asp:ListItem Value="1">域名待审核</asp:ListItem>
<asp:ListItem Value="2">域名已审核</asp:ListItem>
<asp:ListItem Value="3">域名已过期</asp:ListItem>
</asp:DropDownList>
商铺名称 <asp:TextBox ID="Key" runat="server" />
<input type="button" value="搜索" onclick="location='?ComMark='+document.getElementById('ComMark').value+'&amp;ComDomainMark='+document.getElementById('ComDomainMark').value+'&amp;IID='+document.getElementById('IndustryID').value+'&amp;Key='+escape(document.getElementById('Key').value);" />
</form>
<form method="get" action="Admin_ComList.aspx" onsubmit="return confirm('确定将选中的商铺放入回收站？');">
<input type="hidden" name="Act" value="del" />
<table border="1" cellspacing="0" cellpadding="3">
<tr><th></th><th>ID</th><th>会员</th><th>商铺名称</th><th>状态</th><th>注册日期</th><th>域名</th><th>管理</th></tr>
<asp:Repeater ID="Admin_ComList_Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%# Eval("U_ID") %>" /></td><td><%# Eval("U_ID") %></td><td><%# Eval("U_UserName") %></td>
<td><a href="../Company/Index.aspx?ComID=<%# Eval("U_ID") %>" target="_blank"><%# Eval("U_ComName") %></a></td>
<td><%# If(Eval("U_ComMark") = 2, "已审核", "待审核") %></td><td><%# Eval("U_ComRegDate") %></td>
<td><%# Eval("U_ComDomain") %> <%# If(Eval("U_ComDomain") & "" = "", "", If(Eval("U_ComDomainMark") = 1, "已审核", "待审核") & " 到期:" & Eval("U_ComDomainStopDate")) %></td>
<td><a href="Admin_ComEdit.aspx?ID=<%# Eval("U_ID") %>">编辑</a>
<a href="Admin_ComProductList.aspx?ComID=<%# Eval("U_ID") %>">产品</a>
<a href="Admin_ComProductOrder.aspx?ComID=<%# Eval("U_ID") %>">订单</a>
<a href="Admin_ComNewsList.aspx?ComID=<%# Eval("U_ID") %>">新闻</a>
<a href="Admin_ComCouponsList.aspx?ComID=<%# Eval("U_ID") %>">优惠券</a>
<a href="Admin_ComPhotosList.aspx?ComID=<%# Eval("U_ID") %>">图片</a>
<a href="Admin_ComCategory.aspx?ComID=<%# Eval("U_ID") %>">分类</a>
<a href="Admin_ComMenu.aspx?ComID=<%# Eval("U_ID") %>">菜单</a>
<a href="Admin_ComAboutList.aspx?ComID=<%# Eval("U_ID") %>">介绍</a>
<a href="Admin_ComAdList.aspx?ComID=<%# Eval("U_ID") %>">广告</a>
<a href="Admin_ComOnline.aspx?ComID=<%# Eval("U_ID") %>">在线</a>
<a href="Admin_ComMessage.aspx?ComID=<%# Eval("U_ID") %>">留言</a>
<a href="Admin_ComComments.aspx?ComID=<%# Eval("U_ID") %>">点评</a>
<a href="Admin_ComList.aspx<%= PageUrl %>&amp;Act=del&amp;ID=<%# Eval("U_ID") %>" onclick="return confirm('确定放入回收站？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
