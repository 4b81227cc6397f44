<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserMessageInBox" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>收件箱</h3>
<form action="UserMessageInBox.aspx" method="get"><input type="hidden" name="act" value="del" />
<table>
<tr><th></th><th>标题</th><th>发件人</th><th>时间</th><th>状态</th><th>操作</th></tr>
<asp:Repeater ID="UserMessageInBox_Repeater" runat="server"><ItemTemplate>
<tr><td><%#If(Eval("M_RUserID") = 1, "", "<input type=""checkbox"" name=""ID"" value=""" & Eval("M_ID") & """ />")%></td><td><a href="<%#String.Format(ShowUrl, Eval("M_ID"))%>"><%#Eval("M_Title")%></a></td><td><%#If(Eval("M_Type") = 1, Eval("U_UserName"), "系统短信")%></td><td><%#Eval("M_Date")%></td><td><%#If(Eval("M_Mark").ToString.Contains("," & UserID & ","), "已读", "<b>未读</b>")%></td><td><%#If(Eval("M_RUserID") = 1, "", "<a href=""" & String.Format(DelUrl, Eval("M_ID")) & """ onclick=""return confirm('确定删除？');"">删除</a>")%></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" onclick="return confirm('确定删除？');" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</asp:Content>
