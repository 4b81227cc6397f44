<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_Virtual" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>积分发放</title></head>
<body>
<p>积分发放 <a href="Admin_UserPointsRecord.aspx">消费记录</a></p>
<form id="Form1" runat="server">
<table border="1">
<tr><td>会员</td><td><asp:RadioButtonList ID="usertype" runat="server" RepeatLayout="Flow" RepeatDirection="Horizontal"><asp:ListItem Value="0" Selected="True">所有会员</asp:ListItem><asp:ListItem Value="1">指定会员</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>用户名</td><td><asp:TextBox ID="username" runat="server" Columns="60" /> (多个用英文逗号分隔)</td></tr>
<tr><td>操作</td><td><asp:RadioButtonList ID="VirtualType" runat="server" RepeatLayout="Flow" RepeatDirection="Horizontal"><asp:ListItem Value="0" Selected="True">增加</asp:ListItem><asp:ListItem Value="1">扣除</asp:ListItem></asp:RadioButtonList> (扣除只能对指定会员)</td></tr>
<tr><td>数量</td><td><asp:TextBox ID="Virtual" runat="server" Columns="8" /></td></tr>
<tr><td>原因</td><td><asp:TextBox ID="Cause" runat="server" Columns="60" /></td></tr>
</table>
<asp:Button ID="Button1" runat="server" Text="提交" />
</form>
</body>
</html>
