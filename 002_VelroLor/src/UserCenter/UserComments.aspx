<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserComments" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>我的评论</h3>
<p><a href="UserComments.aspx?T=0">信息评论</a> | <a href="UserComments.aspx?T=1">新闻评论</a></p>
<form action="UserComments.aspx" method="get"><input type="hidden" name="T" value="<%=VelroLor.Comm.YTGlobal.Strint(Request.QueryString("T"))%>" /><input type="hidden" name="Act" value="del" />
<table>
<tr><th></th><th>评论对象</th><th>评论内容</th><th>时间</th><th>操作</th></tr>
<asp:Repeater ID="UserComments_Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%#Eval("C_ID")%>" /></td><td><a href="<%#String.Format(ShowUrl, Eval("I_ID"))%>" target="_blank"><%#Eval("I_Title")%></a></td><td><%#Eval("C_Text")%></td><td><%#Eval("C_Date")%></td><td><a href="<%#String.Format(DelUrl, Eval("C_ID"))%>" onclick="return confirm('确定删除？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="删除选中" onclick="return confirm('确定删除？');" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</asp:Content>
