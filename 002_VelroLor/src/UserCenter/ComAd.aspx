<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComAd" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>商铺广告</h3>
<form id="YTForm" runat="server">
<asp:HiddenField ID="A_RanNum" runat="server" />
<table>
<tr><td>标题：</td><td><asp:TextBox ID="A_Title" runat="server" Columns="50" /></td></tr>
<tr><td>链接：</td><td><asp:TextBox ID="A_Url" runat="server" Columns="50" /></td></tr>
<tr><td>图片：</td><td><img id="A_Pic_Pic" src="/<%= A_Pic.Value %>" alt="" height="60" /><asp:HiddenField ID="A_Pic" runat="server" ClientIDMode="Static" /><br /><iframe src="../upload.aspx?r=<%= A_RanNum.Value %>&amp;t=0&amp;ID=A_Pic" width="400" height="30" frameborder="0" scrolling="no"></iframe></td></tr>
<tr><td></td><td><asp:Button ID="Button1" runat="server" Text="保存" /> <a href="ComAdList.aspx">返回列表</a></td></tr>
</table>
</form>
</asp:Content>
