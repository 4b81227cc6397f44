<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserAuthEmail" ClientIDMode="AutoID" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>邮箱认证</h3>
<div><div><fieldset><label><div>
<script type="text/javascript" src="../js/jquery.validate.js"></script>
<form id="YTForm" runat="server"></form>
</asp:Content>
