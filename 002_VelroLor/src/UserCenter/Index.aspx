<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_Index" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>会员首页</h3>
<table>
<tr><td>头像：</td><td><img src="<%=System.Configuration.ConfigurationManager.AppSettings("WebPath") & UserFace%>" alt="" /></td></tr>
<tr><td>余额：</td><td><%=UserVirtual%><%=TF.ShowTemplate("", "{$getcache(virset,1)$}{$getcache(virset,0)$}")%> <a href="UserRecharge.aspx">充值</a></td></tr>
<tr><td>认证：</td><td><a href="UserAuthEmail.aspx"><%=AuthEmailPic%></a> <a href="UserAuthMobile.aspx"><%=AuthMobilePic%></a> <a href="UserAuthRealName.aspx"><%=AuthRealNamePic%></a></td></tr>
<tr><td>商铺：</td><td><%=ComUrlStr%></td></tr>
<tr><td>信息：</td><td><a href="UserInfo.aspx">共 <%=InfoCount%> 条</a>，<a href="UserInfo.aspx?T=3">未审核 <%=NoMarkInfoCount%> 条</a></td></tr>
<tr><td>信息评论：</td><td><a href="UserComments.aspx">共 <%=InfoCommentsCount%> 条</a>，未审核 <%=NoMarkInfoCommentsCount%> 条</td></tr>
<tr><td>新闻评论：</td><td><a href="UserComments.aspx?T=1">共 <%=NewsCommentsCount%> 条</a>，未审核 <%=NoMarkNewsCommentsCount%> 条</td></tr>
<tr><td>短信：</td><td><a href="UserMessageInBox.aspx">共 <%=MessageCount%> 条，未读 <%=OnMarkMessageCount%> 条</a></td></tr>
</table>
</asp:Content>
