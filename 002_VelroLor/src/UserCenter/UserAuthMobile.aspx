<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserAuthMobile" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>手机认证</h3>
<script type="text/javascript" src="../js/jquery.validate.js"></script>
<form id="YTForm" runat="server"></form>
</asp:Content>
