<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComProduct" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>商铺产品</h3>
<form id="YTForm" runat="server">
<asp:HiddenField ID="P_RanNum" runat="server" />
<table>
<tr><td>名称：</td><td><asp:TextBox ID="P_Name" runat="server" Columns="50" /></td></tr>
<tr><td>网站分类：</td><td><span id="P_CategoryIDBox"></span><asp:HiddenField ID="P_CategoryID" runat="server" ClientIDMode="Static" /><script type="text/javascript">YTPicker('P_CategoryIDBox', '../Ajax/AjaxProductcategory.aspx', 'P_CategoryID', '<%= P_CategoryID.Value %>');</script></td></tr>
<tr><td>商铺分类：</td><td><span id="P_ComCategoryIDBox"></span><asp:HiddenField ID="P_ComCategoryID" runat="server" ClientIDMode="Static" /><script type="text/javascript">YTPicker('P_ComCategoryIDBox', '../Ajax/AjaxComCategory.aspx?T=0&UID=<%= ComID %>', 'P_ComCategoryID', '<%= P_ComCategoryID.Value %>');</script> <a href="ComProductCategory.aspx">管理分类</a></td></tr>
<tr><td>价格：</td><td><asp:TextBox ID="P_Price" runat="server" Columns="10" /> 元</td></tr>
<tr><td>新旧：</td><td><asp:RadioButtonList ID="P_Type" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="0" Selected="True">全新</asp:ListItem><asp:ListItem Value="1">二手</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>运费(首件/每增一件)：</td><td>平邮 <asp:TextBox ID="P_PingYou" runat="server" Columns="4" Text="0" />/<asp:TextBox ID="P_PingYouAdd" runat="server" Columns="4" Text="0" />
 快递 <asp:TextBox ID="P_KuaiDi" runat="server" Columns="4" Text="0" />/<asp:TextBox ID="P_KuaiDiAdd" runat="server" Columns="4" Text="0" />
 EMS <asp:TextBox ID="P_Ems" runat="server" Columns="4" Text="0" />/<asp:TextBox ID="P_EmsAdd" runat="server" Columns="4" Text="0" />（都为0时卖家承担运费）</td></tr>
<tr><td>所在地：</td><td><asp:TextBox ID="P_Add" runat="server" Columns="30" /></td></tr>
<tr><td>规格：</td><td><asp:TextBox ID="P_Specification" runat="server" Columns="50" /></td></tr>
<tr><td>图片：</td><td><img id="P_PreviewPic_Pic" src="/<%= P_PreviewPic.Value %>" alt="" height="60" /><asp:HiddenField ID="P_PreviewPic" runat="server" ClientIDMode="Static" /><br /><iframe src="../upload.aspx?r=<%= P_RanNum.Value %>&amp;t=0&amp;ID=P_PreviewPic" width="400" height="30" frameborder="0" scrolling="no"></iframe></td></tr>
<tr><td>简介：</td><td><asp:TextBox ID="P_Text" runat="server" TextMode="MultiLine" Rows="10" Columns="70" ClientIDMode="Static" /><br />可用UBB：[b]粗体[/b] [img]图片地址[/img] [url]网址[/url]</td></tr>
<tr><td>插入图片：</td><td><iframe src="../upload.aspx?r=<%= P_RanNum.Value %>&amp;t=1&amp;ID=P_Text" width="400" height="30" frameborder="0" scrolling="no"></iframe></td></tr>
<tr><td></td><td><asp:Button ID="Button1" runat="server" Text="保存" /> <a href="ComProductList.aspx">返回列表</a></td></tr>
</table>
</form>
</asp:Content>
