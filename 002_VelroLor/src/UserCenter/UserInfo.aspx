<%@ Page Language="vb" AutoEventWireup="false" MasterPageFile="~/UserCenter/UserMaster.Master" Inherits="VelroLor._UserCenter_UserInfo" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
<h3>我的信息</h3>
<p><a href="UserInfo.aspx?T=0">全部</a> | <a href="UserInfo.aspx?T=1">竞价中</a> | <a href="UserInfo.aspx?T=2">已过期</a> | <a href="UserInfo.aspx?T=3">未审核</a> | <a href="../InfoAdd.aspx">发布信息</a></p>
<p><input id="Key" value="<%=Key%>" onfocus="if(this.value=='请输入ID或关键词均可搜索')this.value='';" /> <input type="button" value="搜索" onclick="location='<%=KeyUrl%>'.replace('{tid}','<%=TID%>').replace('{key}',escape(document.getElementById('Key').value));" /></p>
<form action="UserInfo.aspx" method="get"><input type="hidden" name="t" value="<%=T%>" /><input type="hidden" name="TID" value="<%=TID%>" />
<table>
<tr><th></th><th>编号</th><th>标题</th><th>发布时间</th><th>操作</th></tr>
<asp:Repeater ID="UserInfo_Repeater" runat="server"><ItemTemplate>
<tr><td><input type="checkbox" name="ID" value="<%#Eval("I_ID")%>" /></td><td><%#Eval("I_ID")%></td><td><a href="<%#String.Format(ShowUrl, Eval("I_ID"))%>" target="_blank" style="color:<%#Eval("I_Color")%>"><%#Eval("I_Title")%></a><%#If(Eval("I_Top") > 0, " [置顶]", "")%><%#If(Eval("I_bidding") > 0, " [竞价]", "")%></td><td><%#Eval("I_StartDate")%></td>
<td><a href="<%#String.Format(EditUrl, Eval("I_ID"))%>">修改</a> <a href="<%#String.Format(UpDateUrl, Eval("I_ID"))%>">重发</a> <a href="<%#String.Format(ChargesUrl, Eval("I_ID"))%>">增值服务</a> <a href="<%#String.Format(DelUrl, Eval("I_ID"))%>" onclick="return confirm('确定删除？');">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<button type="submit" name="act" value="update">重发选中</button> <button type="submit" name="act" value="del" onclick="return confirm('确定删除？');">删除选中</button>
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
</asp:Content>
