<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComBackgroundPic" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>商铺背景图片</h3>
<form id="YTForm" runat="server">
<asp:HiddenField ID="rannum" runat="server" />
<p><img id="headpic_Pic" src="/<%= headpic.Value %>" alt="" height="60" /><asp:HiddenField ID="headpic" runat="server" ClientIDMode="Static" /><br /><iframe src="../upload.aspx?r=<%= rannum.Value %>&amp;t=0&amp;ID=headpic" width="400" height="30" frameborder="0" scrolling="no"></iframe></p>
<p><asp:Button ID="Button1" runat="server" Text="保存" /></p>
</form>
</asp:Content>
