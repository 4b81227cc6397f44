<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComPhotos" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>商铺相册</h3>
<form id="YTForm" runat="server">
<asp:HiddenField ID="P_RanNum" runat="server" />
<table>
<tr><td>标题：</td><td><asp:TextBox ID="P_Title" runat="server" Columns="50" /></td></tr>
<tr><td>相册：</td><td><span id="P_ComCategoryIDBox"></span><asp:HiddenField ID="P_ComCategoryID" runat="server" ClientIDMode="Static" /><script type="text/javascript">YTPicker('P_ComCategoryIDBox', '../Ajax/AjaxComCategory.aspx?T=3&UID=<%= ComID %>', 'P_ComCategoryID', '<%= P_ComCategoryID.Value %>');</script> <a href="ComPhotosCategory.aspx">管理相册</a></td></tr>
<tr><td>图片：</td><td><img id="P_Pic_Pic" src="/<%= P_Pic.Value %>" alt="" height="60" /><asp:HiddenField ID="P_Pic" runat="server" ClientIDMode="Static" /><br /><iframe src="../upload.aspx?r=<%= P_RanNum.Value %>&amp;t=0&amp;ID=P_Pic" width="400" height="30" frameborder="0" scrolling="no"></iframe></td></tr>
<tr><td>说明：</td><td><asp:TextBox ID="P_Text" runat="server" TextMode="MultiLine" Rows="4" Columns="60" /></td></tr>
<tr><td></td><td><asp:Button ID="Button1" runat="server" Text="保存" /> <a href="ComPhotosList.aspx">返回列表</a></td></tr>
</table>
</form>
</asp:Content>
