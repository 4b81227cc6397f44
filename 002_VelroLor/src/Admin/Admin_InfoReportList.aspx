<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_InfoReportList" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>信息举报</title></head>
<body>
<p>信息举报</p>
<table border="1">
<tr><th>ID</th><th>信息</th><th>举报内容</th><th>IP</th><th>时间</th><th>操作</th></tr>
<asp:Repeater ID="Admin_InfoReportList_Repeater" runat="server"><ItemTemplate>
<tr><td><%#Eval("R_ID")%></td><td><a href="../Info.aspx?ID=<%#Eval("R_Adid")%>" target="_blank"><%#Eval("I_Title")%></a> <a href="Admin_InfoEdit.aspx?ID=<%#Eval("R_Adid")%>">编辑</a></td>
<td><%#Eval("R_Text")%></td><td><%#Eval("R_IP")%></td><td><%#Eval("R_Date")%></td>
<td><a href="?act=del&ID=<%#Eval("R_ID")%>" onclick="return confirm('删除举报？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</body>
</html>
