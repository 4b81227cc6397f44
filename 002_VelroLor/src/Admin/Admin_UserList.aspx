<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_UserList" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>会员管理</title></head>
<body>
<p>会员管理 <a href="Admin_UserRecycler.aspx">会员回收站</a></p>
<form id="form1" runat="server">
状态 <asp:DropDownList ID="Mark" runat="server"><asp:ListItem Value="0">全部</asp:ListItem><asp:ListItem Value="1">未激活</asp:ListItem><asp:ListItem Value="2">已激活</asp:ListItem></asp:DropDownList>
实名认证 <asp:DropDownList ID="AuthRealName" runat="server"><asp:ListItem Value="0">全部</asp:ListItem><asp:ListItem Value="1">已提交</asp:ListItem><asp:ListItem Value="2">重新提交</asp:ListItem><asp:ListItem Value="3">已通过</asp:ListItem></asp:DropDownList>
用户名 <asp:TextBox ID="Key" runat="server" />
<asp:CheckBox ID="OrderId" runat="server" Text="按信息数排序" />
<input type="button" value="搜索" onclick="location='?Mark='+Mark.value+'&AuthRealName='+AuthRealName.value+'&O='+(OrderId.checked?1:0)+'&Key='+escape(Key.value)" />
</form>
<table border="1">
<tr><th>ID</th><th>用户名</th><th>联系人</th><th>积分</th><th>信息数</th><th>状态</th><th>实名</th><th>注册时间</th><th>最后登录</th><th>操作</th></tr>
<asp:Repeater ID="Admin_UserList_Repeater" runat="server"><ItemTemplate>
<tr><td><%#Eval("U_ID")%></td><td><%#Eval("U_UserName")%></td><td><%#Eval("U_RealName")%></td><td><%#Eval("U_Virtual")%></td>
<td><a href="Admin_InfoList.aspx?UserID=<%#Eval("U_ID")%>"><%#Eval("U_Infos")%></a></td><td><%#Eval("U_Mark")%></td><td><%#Eval("U_AuthRealName")%></td>
<td><%#Eval("U_RegDate")%></td><td><%#Eval("U_LoginDate")%> <%#Eval("U_LoginIP")%></td>
<td><a href="Admin_UserEdit.aspx?ID=<%#Eval("U_ID")%>">编辑</a> <a href="Admin_MessageList.aspx?R=<%#Eval("U_ID")%>">短信</a> <a href="<%#PageUrl%>&Act=del&ID=<%#Eval("U_ID")%>" onclick="return confirm('放入回收站？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
