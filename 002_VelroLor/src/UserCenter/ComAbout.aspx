<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComAbout" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>商铺介绍页</h3>
<form id="YTForm" runat="server">
<asp:HiddenField ID="A_RanNum" runat="server" />
<table>
<tr><td>标题：</td><td><asp:TextBox ID="A_Title" runat="server" Columns="50" /></td></tr>
<tr><td>内容：</td><td><asp:TextBox ID="A_Text" runat="server" TextMode="MultiLine" Rows="12" Columns="70" ClientIDMode="Static" /><br />可用UBB：[b]粗体[/b] [img]图片地址[/img] [url]网址[/url]</td></tr>
<tr><td>插入图片：</td><td><iframe src="../upload.aspx?r=<%= A_RanNum.Value %>&amp;t=1&amp;ID=A_Text" width="400" height="30" frameborder="0" scrolling="no"></iframe></td></tr>
<tr><td></td><td><asp:Button ID="Button1" runat="server" Text="保存" /> <a href="ComAboutList.aspx">返回列表</a></td></tr>
</table>
</form>
</asp:Content>
