<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_Label" %>
<%@ Register Assembly="AspNetPager" Namespace="Wuqi.Webdiyer" TagPrefix="webdiyer" %>
<script runat="server">
    '标签分类选项,Selected为选中的分类ID
    Function CategoryOptions(ByVal Selected As Integer) As String
        Dim S As String = ""
        For Each N As System.Xml.XmlNode In VelroLor.Comm.YTGlobal.LoadCacheList("LabelCategory").DocumentElement.SelectNodes("labelcategory")
            S &= "<option value=""" & N.Attributes("t_id").Value & """" & If(N.Attributes("t_id").Value = CStr(Selected), " selected", "") & ">" & New String("　"c, N.Attributes("t_path").Value.Split(","c).Length - 3) & N.Attributes("t_name").Value & "</option>"
        Next
        Return S
    End Function
</script>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>自定义标签</title></head>
<body>
<p><a href="Admin_Label.aspx">自定义标签</a><asp:Label ID="Navigation" runat="server" /> <a href="Admin_LabelCategory.aspx">标签分类</a></p>
<form id="form1" runat="server">
<asp:HiddenField ID="S_LCategoryID" runat="server" />
分类 <select onchange="document.getElementById('S_LCategoryID').value=this.value"><option value="0">全部</option><%=CategoryOptions(VelroLor.Comm.YTGlobal.Strint(Request.QueryString("LCategoryID")))%></select>
类型 <asp:DropDownList ID="S_LType" runat="server"><asp:ListItem Value="0">全部</asp:ListItem><asp:ListItem Value="1">普通</asp:ListItem><asp:ListItem Value="2">多段</asp:ListItem></asp:DropDownList>
标签名 <asp:TextBox ID="S_Key" runat="server" />
<input type="button" value="搜索" onclick="location='?LCategoryID='+document.getElementById('S_LCategoryID').value+'&LType='+document.getElementById('S_LType').value+'&Key='+escape(document.getElementById('S_Key').value)" />
</form>
<form method="post" action="Admin_Label.aspx?act=edit">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th>ID</th><th>标签名</th><th>调用</th><th>说明</th><th>操作</th></tr>
<asp:Repeater ID="Admin_Label_Repeater" runat="server"><ItemTemplate>
<tr><td><%# Eval("L_ID") %><input type="hidden" name="L_ID" value="<%# Eval("L_ID") %>" /></td>
<td>my_<input name="L_Name_<%# Eval("L_ID") %>" value="<%# Eval("l_Name").ToString().Substring(3) %>" /></td>
<td>{$<%# Eval("l_Name") %>$}</td>
<td><input name="L_Remark_<%# Eval("L_ID") %>" value="<%# Eval("l_remark") %>" /></td>
<td><a href="Admin_LabelEdit.aspx?ID=<%# Eval("L_ID") %>">编辑内容</a> <a href="?act=del&amp;L_ID=<%# Eval("L_ID") %>" onclick="return confirm('删除该标签？')">删除</a></td></tr>
</ItemTemplate></asp:Repeater>
</table>
<input type="submit" value="保存修改" />
</form>
<webdiyer:AspNetPager ID="YTPage" runat="server" UrlPaging="true" PageSize="20" OnPageChanged="bindData" />
<form method="post" action="Admin_Label.aspx?act=add">
<h4>添加标签</h4>
<p>分类 <select name="Add_LCategoryID"><option value="0">无</option><%=CategoryOptions(VelroLor.Comm.YTGlobal.Strint(Request.QueryString("LCategoryID")))%></select>
标签名 my_<input name="L_Name" /> 说明 <input name="L_Remark" /></p>
<p>类型 <label><input type="radio" name="L_Type" value="0" checked="checked" />普通</label> <label><input type="radio" name="L_Type" value="1" />多段</label></p>
<p>内容（普通）<br /><textarea name="L_Text" rows="6" cols="80"></textarea></p>
<p>内容（多段）<br /><% For j As Integer = 0 To 7 %><%=j%> <input name="L_Text_<%=j%>" size="70" /><br /><% Next %></p>
<input type="submit" value="添加" />
</form>
</body>
</html>
