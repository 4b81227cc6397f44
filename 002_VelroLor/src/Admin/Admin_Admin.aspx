<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_Admin" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>管理员</title>
<script type="text/javascript" src="../js/jquery.js"></script>
<script type="text/javascript" src="../js/CreateSelect.js"></script>
</head>
<body>
<h3><a href="Admin_AdminList.aspx">管理员列表</a> &gt; 管理员</h3>
<form id="YTForm" runat="server">
<asp:HiddenField ID="AdminCityPath" runat="server" /><asp:HiddenField ID="AllPermissions" runat="server" /><asp:HiddenField ID="SelectPermissions" runat="server" />
<asp:TextBox ID="OUserPass" runat="server" TextMode="Password" style="display:none" />
<table>
<tr><td>帐号</td><td><asp:TextBox ID="UserName" runat="server" /></td></tr>
<tr><td>密码</td><td><asp:TextBox ID="UserPass" runat="server" TextMode="Password" /></td></tr>
<tr><td>管理分站</td><td><span id="CityList"><asp:HiddenField ID="CityID" runat="server" /></span> (不选为全部分站)</td></tr>
<tr><td>权限</td><td id="PermissionList">
<% Dim Names() As String = "全部权限,添加新闻,编辑新闻,删除新闻,编辑会员,删除会员,添加管理员,编辑管理员,删除管理员,添加友情链接,编辑友情链接,删除友情链接,添加图片广告,编辑图片广告,删除图片广告,添加文字广告,编辑文字广告,删除文字广告,添加代码广告,编辑代码广告,删除代码广告,添加帮助,编辑帮助,删除帮助,添加常用电话,编辑常用电话,删除常用电话,新闻评论,编辑信息,删除信息,信息管理,审核信息,删除评论,还原信息,彻底删除信息,还原新闻,彻底删除新闻,还原会员,彻底删除会员,审核评论,新闻评论审核,信息举报,发送短信,短信管理,删除短信,分站设置,积分发放,添加网址,编辑网址,删除网址,商铺管理,删除商铺,还原商铺,彻底删除商铺".Split(","c) %>
<% For i As Integer = 0 To Names.Length - 1 %><label><input type="checkbox" name="Permissions" value="<%= i %>" /><%= Names(i) %></label> <% Next %>
</td></tr>
</table>
<asp:Button ID="Submit" runat="server" Text="保存" OnClick="Submit_Click" />
</form>
<script type="text/javascript">
(function(){
	var All = document.getElementById("AllPermissions").value, Sel = document.getElementById("SelectPermissions").value;
	var Boxes = document.getElementById("PermissionList").getElementsByTagName("input");
	for (var i = 0; i < Boxes.length; i++) {
		var V = "," + Boxes[i].value + ",";
		Boxes[i].checked = Sel.indexOf(V) >= 0;
		if (All != ",0," && All.indexOf(V) < 0) Boxes[i].parentNode.style.display = "none";
	}
})();
if (window.CreateSelect) $(function(){ CreateSelect("CityList","CityID",$("#CityID").val(),0,"选择分站","","../ajax/City"); });
</script>
</body>
</html>
