<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserInfoCharges" %>
<%@ Import Namespace="VelroLor.Comm" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<% Dim W() As String = GetCache("webset"), V() As String = GetCache("VirSet") %>
<h3>增值服务：<%=InfoTitle%></h3>
<p>您的余额：<%=Virtual%><%=DName%> <a href="UserRecharge.aspx">充值</a></p>
<form action="UserInfoCharges.aspx?ID=<%=ThisID%>&amp;act=save" method="post">
<table>
<%If W(35) = "1" And V(5) <> "0" Then%><tr><td>标题颜色：</td><td><%If UseColor = 0 Then%><input type="checkbox" name="Color" value="1" /> <%=V(5)%><%=DName%><%Else%>已开通<%End If%></td></tr><%End If%>
<%If W(41) = "1" And V(6) <> "0" Then%><tr><td>预览图片：</td><td><%If UsePreviewPic = 0 Then%><input type="checkbox" name="PreviewPic" value="1" /> <%=V(6)%><%=DName%><%Else%>已开通<%End If%></td></tr><%End If%>
<%If W(33) <> "0" And V(7) <> "0" Then%><tr><td>上传图片：</td><td><%If UsePic = 0 Then%><input type="checkbox" name="Pic" value="1" /> <%=V(7)%><%=DName%><%Else%>已开通<%End If%></td></tr><%End If%>
<%If W(29) = "1" And V(9) <> "0" Then%><tr><td>编辑器：</td><td><%If UseEditor = 0 Then%><input type="checkbox" name="Editor" value="1" /> <%=V(9)%><%=DName%><%Else%>已开通<%End If%></td></tr><%End If%>
<%If W(20) = "0" And V(10) <> "0" And Mark = 0 Then%><tr><td>免审核：</td><td><input type="checkbox" name="Mark" value="1" /> <%=V(10)%><%=DName%></td></tr><%End If%>
<%If W(38) = "1" Then%><tr><td>竞价排名：</td><td>每天 <input name="Bidding" size="4" /><%=DName%>，共 <input name="BiddingStopDate" size="4" /> 天<%If Bidding > 0 Then%>（当前每天 <%=Bidding%><%=DName%>，到期 <%=BiddingStopDate%>）<%End If%></td></tr><%End If%>
<tr><td></td><td><input type="submit" value="购买" /> <a href="UserInfoEdit.aspx?ID=<%=ThisID%>">修改信息</a></td></tr>
</table>
</form>
</asp:Content>
