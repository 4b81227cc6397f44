<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComNews" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>商铺新闻</h3>
<form id="YTForm" runat="server">
<asp:HiddenField ID="N_RanNum" runat="server" />
<table>
<tr><td>标题：</td><td><asp:TextBox ID="N_Title" runat="server" Columns="50" /></td></tr>
<tr><td>分类：</td><td><span id="N_ComCategoryIDBox"></span><asp:HiddenField ID="N_ComCategoryID" runat="server" ClientIDMode="Static" /><script type="text/javascript">YTPicker('N_ComCategoryIDBox', '../Ajax/AjaxComCategory.aspx?T=1&UID=<%= ComID %>', 'N_ComCategoryID', '<%= N_ComCategoryID.Value %>');</script> <a href="ComNewsCategory.aspx">管理分类</a></td></tr>
<tr><td>缩略图：</td><td><img id="N_PreviewPic_Pic" src="/<%= N_PreviewPic.Value %>" alt="" height="60" /><asp:HiddenField ID="N_PreviewPic" runat="server" ClientIDMode="Static" /><br /><iframe src="../upload.aspx?r=<%= N_RanNum.Value %>&amp;t=0&amp;ID=N_PreviewPic" width="400" height="30" frameborder="0" scrolling="no"></iframe></td></tr>
<tr><td>内容：</td><td><asp:TextBox ID="N_Text" runat="server" TextMode="MultiLine" Rows="12" Columns="70" ClientIDMode="Static" /><br />可用UBB：[b]粗体[/b] [img]图片地址[/img] [url]网址[/url]</td></tr>
<tr><td>插入图片：</td><td><iframe src="../upload.aspx?r=<%= N_RanNum.Value %>&amp;t=1&amp;ID=N_Text" width="400" height="30" frameborder="0" scrolling="no"></iframe></td></tr>
<tr><td></td><td><asp:Button ID="Button1" runat="server" Text="保存" /> <a href="ComNewsList.aspx">返回列表</a></td></tr>
</table>
</form>
</asp:Content>
