<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserFavorites" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>我的收藏</h3>
<form action="UserFavorites.aspx" method="get"><input type="hidden" name="act" value="del" />
<table>
<tr><th></th><th>信息</th><th>收藏时间</th><th>操作</th></tr>
<asp:Repeater ID="UserFavorites_Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%#Eval("F_ID")%>" /></td><td><a href="<%#String.Format(ShowUrl, Eval("I_ID"))%>" target="_blank"><%#Eval("I_Title")%></a></td><td><%#Eval("F_Date")%></td><td><a href="<%#String.Format(DelUrl, Eval("F_ID"))%>" onclick="return confirm('确定删除？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" onclick="return confirm('确定删除？');" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</asp:Content>
