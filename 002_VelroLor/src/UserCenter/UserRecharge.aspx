<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserRecharge" %>
<%@ Import Namespace="VelroLor.Comm" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>在线充值</h3>
<%If T > 0 And Amount >= 10 Then%>
<p>充值订单已生成：<%=Amount%> 元，请付款。</p>
<%If T = 1 Then%><%=Recharge_url%><%Else%><form method="post" action="https://www.cncard.net/purchase/getorder.asp" target="_blank"><%=Recharge_url%></form><%End If%>
<%Else%>
<%If T > 0 Then%><p><b>充值金额不能少于10元！</b></p><%End If%>
<form method="post" action="UserRecharge.aspx?T=1">
<table>
<tr><td>会员：</td><td><%=U_UserName%></td></tr>
<tr><td>金额：</td><td><input name="Money" size="6" /> 元（至少10元，1元 = <%=GetCache("VirSet")(2)%><%=GetCache("VirSet")(1)%><%=GetCache("VirSet")(0)%>）</td></tr>
<tr><td></td><td><input type="submit" value="支付宝支付" formaction="UserRecharge.aspx?T=1" /> <input type="submit" value="网银支付" formaction="UserRecharge.aspx?T=2" /></td></tr>
</table>
</form>
<%End If%>
</asp:Content>
