<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_UserRechargeList" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>充值记录</title></head>
<body>
<p>充值记录</p>
<form id="form1" runat="server">
方式 <asp:DropDownList ID="Way" runat="server"><asp:ListItem Value="0">全部</asp:ListItem><asp:ListItem Value="1">支付宝</asp:ListItem><asp:ListItem Value="2">网银在线</asp:ListItem></asp:DropDownList>
用户名 <asp:TextBox ID="Key" runat="server" />
<input type="button" value="搜索" onclick="location='?Way='+Way.value+'&Key='+escape(Key.value)" />
</form>
<table border="1">
<tr><th>ID</th><th>用户名</th><th>金额</th><th>积分</th><th>方式</th><th>充值时间</th><th>操作</th></tr>
<asp:Repeater ID="RepeaterList" runat="server"><ItemTemplate>
<tr><td><%#Eval("R_ID")%></td><td><%#Eval("U_UserName")%></td><td><%#Eval("R_Amount")%></td><td><%#Eval("R_Virtual")%></td><td><%#Eval("R_Way")%></td><td><%#Eval("R_RechargeDate")%></td>
<td><a href="<%#PageUrl%>&Act=del&ID=<%#Eval("R_ID")%>" onclick="return confirm('删除记录？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
