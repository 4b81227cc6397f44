<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_MessageList" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>短信管理</title></head>
<body>
<p>短信管理 <a href="Admin_SendMessage.aspx">发送短信</a></p>
<form id="s_form" runat="server">
<asp:HiddenField ID="PageUrl" runat="server" />
<asp:RadioButtonList ID="S_Type" runat="server" RepeatLayout="Flow" RepeatDirection="Horizontal"><asp:ListItem Value="0">系统短信</asp:ListItem><asp:ListItem Value="1">会员短信</asp:ListItem></asp:RadioButtonList>
标题 <asp:TextBox ID="S_Key" runat="server" />
<input type="button" value="搜索" onclick="location='?T='+(document.getElementById('S_Type_1').checked?1:0)+'&Key='+escape(S_Key.value)" />
</form>
<table border="1">
<tr><th>ID</th><th>发送者</th><th>接收者</th><th>标题</th><th>时间</th><th>IP</th><th>操作</th></tr>
<asp:Repeater ID="Admin_MessageList_Repeater" runat="server"><ItemTemplate>
<tr><td><%#Eval("M_ID")%></td><td><%#Eval("SUserName")%></td><td><a href="?R=<%#Eval("RUserID")%>&T=<%#S_Type.SelectedValue%>"><%#Eval("RUserName")%></a></td>
<td><%#Eval("M_Title")%></td><td><%#Eval("M_Date")%></td><td><%#Eval("M_IP")%></td>
<td><a href="Admin_EditMessage.aspx?ID=<%#Eval("M_ID")%>">编辑</a> <a href="<%#PageUrl.Value%>&act=del&ID=<%#Eval("M_ID")%>" onclick="return confirm('删除短信？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
