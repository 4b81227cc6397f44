<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComCouponsList" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>优惠券</h3>
<form method="get" action="ComCouponsList.aspx"><input type="hidden" name="act" value="del" />
<table>
<tr><th></th><th>标题</th><th>有效期至</th><th>操作</th></tr>
<asp:Repeater ID="ComCoupons_Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%# Eval("C_ID") %>" /></td><td><a href="<%# String.Format(ShowUrl, Eval("C_ID")) %>" target="_blank"><%# Eval("C_Title") %></a></td><td><%# Eval("C_StopDate", "{0:yyyy-MM-dd}") %></td>
<td><a href="<%# String.Format(EditUrl, Eval("C_ID")) %>">修改</a> <a href="<%# String.Format(DelUrl, Eval("C_ID")) %>" onclick="return confirm('确定删除吗？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" onclick="return confirm('确定删除吗？');" /> <a href="ComCoupons.aspx">添加优惠券</a>
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</asp:Content>
