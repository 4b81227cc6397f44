<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserEditPass" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>修改密码</h3>
<form action="UserEditPass.aspx?act=ok" method="post" onsubmit="if(this.NUserPass.value!=this.NUserPass2.value){alert('两次输入的新密码不一致！');return false;}">
<table>
<tr><td>当前密码：</td><td><input type="password" name="UserPass" /></td></tr>
<tr><td>新密码：</td><td><input type="password" name="NUserPass" /></td></tr>
<tr><td>确认新密码：</td><td><input type="password" name="NUserPass2" /></td></tr>
<tr><td></td><td><input type="submit" value="修改" /></td></tr>
</table>
</form>
</asp:Content>
