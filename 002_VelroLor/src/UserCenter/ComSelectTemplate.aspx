<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComSelectTemplate" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>商铺模板</h3>
<p>当前模板：<%= TemplateName %>　到期：<%= StopDate %>　您的余额：<%= UserVirtual %></p>
<form id="YTForm" runat="server">
<table>
<tr><th>预览</th><th>名称</th><th>价格(一年)</th><th>操作</th></tr>
<asp:Repeater ID="ComSelectTemplate_Repeater" runat="server"><ItemTemplate>
<tr><td><img src="/<%# Eval("C_PreviewPic") %>" alt="" height="60" /></td><td><%# Eval("C_Name") %><%# If(CInt(Eval("C_Default")) = 1, "（默认）", "") %></td><td><%# Eval("C_Money") %></td>
<td><a href="ComTemplateIntroduction.aspx?ID=<%# Eval("C_ID") %>" target="_blank">介绍</a> <a href="<%# Eval("C_Url") %>" target="_blank">演示</a>
<a href="ComSelectTemplate.aspx?Act=buy&amp;ID=<%# Eval("C_ID") %>" onclick="return confirm('确定使用此模板吗？');"><%# If(CInt(Eval("C_ID")) = TemplateID, "续费", "使用") %></a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</form>
</asp:Content>
