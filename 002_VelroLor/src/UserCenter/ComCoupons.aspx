<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComCoupons" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>优惠券</h3>
<form id="YTForm" runat="server">
<asp:HiddenField ID="C_RanNum" runat="server" />
<table>
<tr><td>标题：</td><td><asp:TextBox ID="C_Title" runat="server" Columns="50" /></td></tr>
<tr><td>缩略图：</td><td><img id="C_PreviewPic_Pic" src="/<%= C_PreviewPic.Value %>" alt="" height="60" /><asp:HiddenField ID="C_PreviewPic" runat="server" ClientIDMode="Static" /><br /><iframe src="../upload.aspx?r=<%= C_RanNum.Value %>&amp;t=0&amp;ID=C_PreviewPic" width="400" height="30" frameborder="0" scrolling="no"></iframe></td></tr>
<tr><td>优惠券图片：</td><td><img id="C_Pic_Pic" src="/<%= C_Pic.Value %>" alt="" height="60" /><asp:HiddenField ID="C_Pic" runat="server" ClientIDMode="Static" /><br /><iframe src="../upload.aspx?r=<%= C_RanNum.Value %>&amp;t=0&amp;ID=C_Pic" width="400" height="30" frameborder="0" scrolling="no"></iframe></td></tr>
<tr><td>简介：</td><td><asp:TextBox ID="C_Text" runat="server" TextMode="MultiLine" Rows="6" Columns="60" /></td></tr>
<tr><td>有效期至：</td><td><asp:TextBox ID="C_StopDate" runat="server" />（如 2027-12-31）</td></tr>
<tr><td></td><td><asp:Button ID="Button1" runat="server" Text="保存" /> <a href="ComCouponsList.aspx">返回列表</a></td></tr>
</table>
</form>
</asp:Content>
