<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_NewsCommentsList" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>新闻评论</title></head>
<body>
<p>新闻评论</p>
<form id="form1" runat="server">
<asp:HiddenField ID="PageUrl" runat="server" />
关键字 <asp:TextBox ID="S_Key" runat="server" />
<input type="button" value="搜索" onclick="location='?Key='+escape(S_Key.value)" />
<table border="1">
<tr><th>ID</th><th>新闻</th><th>会员</th><th>内容</th><th>时间</th><th>IP</th><th>审核</th><th>操作</th></tr>
<asp:Repeater ID="NewsCommentsList_Repeater" runat="server"><ItemTemplate>
<tr><td><%#Eval("C_ID")%><input type="hidden" name="ID" value="<%#Eval("C_ID")%>" /></td>
<td><a href="?N_ID=<%#Eval("N_ID")%>"><%#Eval("N_Title")%></a></td><td><a href="?UserID=<%#Eval("C_UserID")%>"><%#Eval("U_UserName")%></a></td>
<td><%#Eval("C_Text")%></td><td><%#Eval("C_Date")%></td><td><%#Eval("C_IP")%></td>
<td><input type="checkbox" name="Mark_<%#Eval("C_ID")%>" value="1" <%#If(Eval("C_Mark") = 1, "checked", "")%> /></td>
<td><a href="<%#PageUrl.Value%>&Act=del&ID=<%#Eval("C_ID")%>" onclick="return confirm('删除评论？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存审核" onclick="this.form.action=PageUrl.value+'&Act=save'" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
