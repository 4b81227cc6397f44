<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserMessageShow" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3><%=M_Title%></h3>
<p>发件人：<%=M_UserName%></p>
<div><%=M_Text%></div>
<p><a href="UserMessageInBox.aspx">返回收件箱</a> <a href="UserMessageSend.aspx?UserName=<%=Server.UrlEncode(M_UserName)%>">回复</a></p>
</asp:Content>
