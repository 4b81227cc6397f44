<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_UserPointsRecord" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>消费记录</title></head>
<body>
<p>消费记录 <a href="Admin_Virtual.aspx">积分发放</a></p>
<form id="form1" runat="server">
类型 <asp:DropDownList ID="Way" runat="server"><asp:ListItem Value="0">全部</asp:ListItem><asp:ListItem Value="1">增加</asp:ListItem><asp:ListItem Value="2">扣除</asp:ListItem></asp:DropDownList>
用户名 <asp:TextBox ID="Key" runat="server" />
<input type="button" value="搜索" onclick="location='?Way='+Way.value+'&Key='+escape(Key.value)" />
</form>
<table border="1">
<tr><th>ID</th><th>用户名</th><th>类型</th><th>积分</th><th>原因</th><th>时间</th><th>操作</th></tr>
<asp:Repeater ID="Pointslist" runat="server"><ItemTemplate>
<tr><td><%#Eval("C_ID")%></td><td><%#Eval("U_UserName")%></td><td><%#If(Eval("C_Type") = 0, "增加", "扣除")%></td><td><%#Eval("C_Virtual")%></td><td><%#Eval("C_Cause")%></td><td><%#Eval("C_Date")%></td>
<td><a href="<%#PageUrl%>&Act=del&ID=<%#Eval("C_ID")%>" onclick="return confirm('删除记录？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
