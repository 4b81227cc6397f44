<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_UserFaceList" %>
<% Dim RanNum As String = VelroLor.Comm.YTGlobal.GetRanNum() %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>头像管理</title>
<script type="text/javascript">
function UpReturn(Err, Msg, T, ID) { if (Err != '') alert(Err); else document.getElementById(ID).value = Msg; }
// 添加/删除后列表显示在 ?act= 地址上，换回列表地址，以免修改后返回时重做该操作
if (location.search.indexOf('act=') >= 0 && window.history.replaceState) history.replaceState(null, '', 'Admin_UserFaceList.aspx');
</script>
</head>
<body>
<h3>头像管理</h3>
<form method="post" action="Admin_UserFaceList.aspx?act=edit">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>ID</th><th>头像</th><th>名称</th><th>排序</th><th>操作</th></tr>
<asp:Repeater ID="Admin_UserFaceList_Repeater" runat="server"><ItemTemplate>
<tr><td><%# Eval("F_ID") %><input type="hidden" name="ID" value="<%# Eval("F_ID") %>" /></td>
<td><img src="../<%# Eval("F_Pic") %>" alt="" width="48" height="48" /></td>
<td><input name="F_Name_<%# Eval("F_ID") %>" value="<%# Eval("F_Name") %>" /></td>
<td><input name="F_OrderID_<%# Eval("F_ID") %>" value="<%# Eval("F_OrderID") %>" size="4" /></td>
<td><a href="Admin_UserFaceList.aspx?act=del&amp;ID=<%# Eval("F_ID") %>" onclick="return confirm('删除该头像？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<form method="post" action="Admin_UserFaceList.aspx?act=save">
<h4>添加头像</h4>
<input type="hidden" name="F_RanNum" value="<%= RanNum %>" />
名称 <input name="F_Name" /> 排序 <input name="F_OrderID" value="0" size="4" /> 图片 <input name="F_Pic" id="F_Pic" readonly="readonly" size="40" /><br />
<iframe src="../upload.aspx?r=<%= RanNum %>&amp;t=0&amp;ID=F_Pic" width="400" height="30" frameborder="0" scrolling="no"></iframe><br />
<input type="submit" value="添加" />
</form>
</body>
</html>
