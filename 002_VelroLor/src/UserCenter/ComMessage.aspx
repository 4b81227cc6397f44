<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_ComMessage" MasterPageFile="~/UserCenter/ComMaster.Master" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>留言管理</h3>
<form method="get" action="ComMessage.aspx"><input type="hidden" name="act" value="del" />
<asp:Repeater ID="ComMessage_Repeater" runat="server"><ItemTemplate>
<div><input type="checkbox" name="ID" value="<%# Eval("M_ID") %>" /> <%# Eval("M_Contact") %>　<%# Eval("M_MessageDate") %><br />
<%# Eval("M_Message") %><br />
回复：<%# Eval("M_Reply") %> <%# Eval("M_ReplyDate") %><br />
<a href="#reply" onclick="document.getElementById('M_ID').value='<%# Eval("M_ID") %>';">回复</a> <a href="<%# String.Format(DelUrl & "", Eval("M_ID")) %>" onclick="return confirm('确定删除吗？');">删除</a></div><hr />
</ItemTemplate></asp:Repeater>
<input type="submit" value="删除选中" onclick="return confirm('确定删除吗？');" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
<form id="YTForm" runat="server"><a name="reply"></a>
<asp:HiddenField ID="M_ID" runat="server" ClientIDMode="Static" />
回复内容：<br /><asp:TextBox ID="M_Reply" runat="server" TextMode="MultiLine" Rows="4" Columns="60" /><br />
<asp:Button ID="Button1" runat="server" Text="回复" OnClientClick="if(document.getElementById('M_ID').value==''){alert('请先点击要回复的留言');return false;}" />
</form>
</asp:Content>
