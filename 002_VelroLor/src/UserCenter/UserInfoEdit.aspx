<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserInfoEdit" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>修改信息</h3>
<div id="Container" runat="server"></div>
<script type="text/javascript">var InfoData={<%=InfoData%>};var f=document.getElementById('Text');if(f&&InfoData.optional.charAt(0)!='1')f.value=InfoData.text.replace(/<br \/>/g,'\n');</script>
</asp:Content>
