<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserAuthRealName" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>实名认证</h3>
<p>状态：<%If AuthRealName = 3 Then%>已通过实名认证<%ElseIf AuthRealName = 0 Then%>未提交<%Else%>已提交，等待审核<%End If%></p>
<form action="UserAuthRealName.aspx?act=save" method="post">
<table>
<tr><td>真实姓名：</td><td><input name="RealName" value="<%=realname%>" /></td></tr>
<tr><td>证件图片：</td><td><input name="IDPic" id="IDPic" value="<%=IdPic%>" readonly="readonly" /><br />
<iframe src="../upload.aspx?r=<%=Rannum%>&amp;ID=IDPic" width="400" height="30" frameborder="0" scrolling="no"></iframe></td></tr>
<tr><td></td><td><input type="submit" value="提交审核" /></td></tr>
</table>
</form>
<script type="text/javascript">function UpReturn(e,m,t,id){if(e!='')alert(e);else document.getElementById(id).value=m;}</script>
</asp:Content>
