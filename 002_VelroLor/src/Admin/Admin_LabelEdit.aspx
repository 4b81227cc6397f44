<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_LabelEdit" %>
<script runat="server">
    '标签分类选项,Selected为选中的分类ID
    Function CategoryOptions(ByVal Selected As String) As String
        Dim S As String = ""
        For Each N As System.Xml.XmlNode In VelroLor.Comm.YTGlobal.LoadCacheList("LabelCategory").DocumentElement.SelectNodes("labelcategory")
            S &= "<option value=""" & N.Attributes("t_id").Value & """" & If(N.Attributes("t_id").Value = Selected, " selected", "") & ">" & New String("　"c, N.Attributes("t_path").Value.Split(","c).Length - 3) & N.Attributes("t_name").Value & "</option>"
        Next
        Return S
    End Function
</script>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>编辑标签</title></head>
<body>
<p><a href="Admin_Label.aspx">自定义标签</a> &gt; 编辑标签</p>
<form id="form1" runat="server">
<asp:HiddenField ID="LID" runat="server" />
<asp:Table ID="Table1" runat="server" BorderWidth="1" CellPadding="3">
<asp:TableRow><asp:TableCell>分类</asp:TableCell><asp:TableCell ID="LabelCategoryList"><select onchange="document.getElementById('LID').value=this.value"><option value="0">无</option><%=CategoryOptions(LID.Value)%></select></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>标签名</asp:TableCell><asp:TableCell>my_<asp:TextBox ID="L_Name" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell>说明</asp:TableCell><asp:TableCell><asp:TextBox ID="L_Remark" runat="server" Columns="60" /></asp:TableCell></asp:TableRow>
</asp:Table>
<p><asp:Label runat="server">内容<br /><asp:PlaceHolder runat="server"><asp:TextBox ID="L_Text" runat="server" TextMode="MultiLine" Rows="10" Columns="80" /></asp:PlaceHolder></asp:Label></p>
<p><asp:Label runat="server">第1段<br /><asp:PlaceHolder runat="server"><asp:TextBox ID="L_Text_0" runat="server" TextMode="MultiLine" Rows="3" Columns="80" /></asp:PlaceHolder></asp:Label></p>
<p><asp:Label runat="server">第2段<br /><asp:PlaceHolder runat="server"><asp:TextBox ID="L_Text_1" runat="server" TextMode="MultiLine" Rows="3" Columns="80" /></asp:PlaceHolder></asp:Label></p>
<p><asp:Label runat="server">第3段<br /><asp:PlaceHolder runat="server"><asp:TextBox ID="L_Text_2" runat="server" TextMode="MultiLine" Rows="3" Columns="80" /></asp:PlaceHolder></asp:Label></p>
<p><asp:Label runat="server">第4段<br /><asp:PlaceHolder runat="server"><asp:TextBox ID="L_Text_3" runat="server" TextMode="MultiLine" Rows="3" Columns="80" /></asp:PlaceHolder></asp:Label></p>
<p><asp:Label runat="server">第5段<br /><asp:PlaceHolder runat="server"><asp:TextBox ID="L_Text_4" runat="server" TextMode="MultiLine" Rows="3" Columns="80" /></asp:PlaceHolder></asp:Label></p>
<p><asp:Label runat="server">第6段<br /><asp:PlaceHolder runat="server"><asp:TextBox ID="L_Text_5" runat="server" TextMode="MultiLine" Rows="3" Columns="80" /></asp:PlaceHolder></asp:Label></p>
<p><asp:Label runat="server">第7段<br /><asp:PlaceHolder runat="server"><asp:TextBox ID="L_Text_6" runat="server" TextMode="MultiLine" Rows="3" Columns="80" /></asp:PlaceHolder></asp:Label></p>
<p><asp:Label runat="server">第8段<br /><asp:PlaceHolder runat="server"><asp:TextBox ID="L_Text_7" runat="server" TextMode="MultiLine" Rows="3" Columns="80" /></asp:PlaceHolder></asp:Label></p>
<asp:Button ID="Button1" runat="server" Text="保存" />
</form>
</body>
</html>
