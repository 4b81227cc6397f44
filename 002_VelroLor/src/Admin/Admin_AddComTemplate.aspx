<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_AddComTemplate" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>商铺模板</title>
<script type="text/javascript">
function UpReturn(err,msg){if(err!='')alert(err);else if(msg!='')document.getElementById('C_PreviewPic').value=msg;}
</script>
</head>
<body>
<p><a href="Admin_ComTemplate.aspx">商铺模板</a> &gt; <asp:Label ID="Navigation" runat="server" /></p>
<form id="YTForm" runat="server">
<asp:HiddenField ID="RanNum" runat="server" />
<asp:HiddenField ID="C_PreviewPic" runat="server" />
<table border="1" cellspacing="0" cellpadding="3">
<tr><td>模板名称</td><td><asp:TextBox ID="C_Name" runat="server" /></td></tr>
<tr><td>目录</td><td>Resource/ComTemplate/<asp:TextBox ID="C_Folder" runat="server" /></td></tr>
<tr><td>价格</td><td><asp:TextBox ID="C_Money" runat="server" Text="0" Columns="6" /></td></tr>
<tr><td>演示地址</td><td><asp:TextBox ID="C_Url" runat="server" Columns="50" /></td></tr>
<tr><td>预览图</td><td><%=C_PreviewPic.Value%> <iframe src="../upload.aspx?r=<%=RanNum.Value%>" width="300" height="25" scrolling="no" frameborder="0"></iframe></td></tr>
<tr><td>介绍</td><td><asp:TextBox ID="C_Text" runat="server" TextMode="MultiLine" Rows="8" Columns="70" /></td></tr>
</table>
<asp:Button ID="Button1" runat="server" Text="保存" />
</form>
</body>
</html>
