<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComEdit" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<div id="Container" runat="server"></div>
</asp:Content>
