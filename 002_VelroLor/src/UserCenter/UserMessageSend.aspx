<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserMessageSend" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>发短信</h3>
<form action="UserMessageSend.aspx?act=save" method="post">
<table>
<tr><td>收件人：</td><td><input name="UserName" value="<%=Server.HtmlEncode(Request.QueryString("UserName") & "")%>" /></td></tr>
<tr><td>标题：</td><td><input name="Title" size="50" /></td></tr>
<tr><td>内容：</td><td><textarea name="Text" rows="8" cols="50"></textarea></td></tr>
<tr><td></td><td><input type="submit" value="发送" /></td></tr>
</table>
</form>
</asp:Content>
