' Lets an administrator view and edit the width and height of each ad slot for one template,
' either for picture ads or for code ads. Page_Load checks login and permission, then reads the
' template list with YTGlobal.LoadCacheList. It picks the template from the query string, or the
' default one, and splits its stored size string into TempArray on the "‖" separator. It then
' either saves the posted changes through Save, or renders a paged table of editable width and
' height fields. Save relies on the Template, A_Type, XmlDoc and TempArray values that Page_Load
' sets just before calling it.
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Xml
Imports System.Configuration

Public Class Admin_AdSize
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' State shared between Page_Load and Save: TempArray holds one "width|height" entry per slot,
    ''' Template is the chosen template id, and A_Type is 0 for picture ads or 1 for code ads.
    ''' </summary>
    Public TempArray() As String,Template As Integer,A_Type As Integer
	Public XmlDoc As XmlDocument
	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		Admin.CheckLogin(0, ",0,")
		' The permission check runs after CheckLogin and stops the page with a message before any
		' template data is loaded.
		If Admin.CheckPermissions("") = False Then Response.Write("您无权管理！") : Return
		Dim AdCount As Short,TemplateNode As XmlNode,WebSet As Array
        XmlDoc = YTGlobal.LoadCacheList("template")
        Dim PicW As String = "", PicH As String = ""
        A_Type = YTGlobal.Strint(Request.QueryString("A_Type"))
        Template = YTGlobal.Strint(Request.QueryString("Template"))
        ' A missing or zero Template parameter falls back to the template marked t_default='1';
        ' only templates with t_type='0' are considered.
        If Template = 0 Then Template = YTGlobal.Strint(XmlDoc.DocumentElement.SelectSingleNode("template[@t_default='1' and @t_type='0']").Attributes("t_id").Value)
        TemplateNode = XmlDoc.DocumentElement.SelectSingleNode("template[@t_id='" & Template & "' and @t_type='0']")
		' A template id that does not match a t_type='0' node gets an alert and a browser back
		' step, and the response ends here.
		If not TemplateNode Is Nothing Then
		PicW = TemplateNode.Attributes("t_picadsize").Value : PicH = TemplateNode.Attributes("t_dmadsize").Value : TemplateNode = Nothing
		Else
		XmlDoc = Nothing : Response.Write("<script>alert('非法提交');history.go(-1);</script>") : Response.End
		End If 
		' Picture ads use t_picadsize and webset entry 24 as the slot count; code ads use
		' t_dmadsize and entry 26.
		If A_Type = 0 Then WebSet = YTGlobal.GetCache("webset") : AdCount = YTGlobal.Strint(WebSet(24)) : TempArray = Split(PicW, "‖")
		' Any nonzero type becomes 1, so the links and the hidden form below only ever carry 0 or
		' 1.
		If A_Type <> 0 Then A_Type = 1 : WebSet = YTGlobal.GetCache("webset") : AdCount = YTGlobal.Strint(WebSet(26)) : TempArray = Split(PicH,"‖")
		' Saving happens after TempArray is filled, so Save edits the current list in place. The
		' Template table is then re-queried through DataToXml and the response ends without
		' rendering the page.
		If LCase(YTGlobal.ReplaceTitle(Request.QueryString("act")))="save" Then Save() : XmlDoc = Nothing : YTGlobal.DataToXml("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "Template]", "Template", "TemplateList") : Response.End() '更新缓存
		Response.Write("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCr)
		Response.Write("<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCr)
		Response.Write("<head>" & vbCr)
		Response.Write("<meta http-equiv=""Content-Type"" content=""text/html; charset=gb2312"" />" & vbCr)
		Response.Write("<script language=""javascript"" src=""../js/jquery.js""></script>" & vbCr)
		Response.Write("<LINK rel=""stylesheet"" type=""text/css"" href=""Css/style.css""> " & vbCr)
		Response.Write("</head>" & vbCr)
		Response.Write("<body>" & vbCr)
		Response.Write(vbTab & "<script type=""text/javascript"">" & vbCr)
		Response.Write(vbTab & " <!--//" & vbCr)
		Response.Write(vbTab & vbTab & " function Save(ID)" & vbCr)
		Response.Write(vbTab & vbTab & " {" & vbCr)
		' Save(0) walks every row checkbox; Save(n) handles only row n. Rows are matched through
		' the index n in the ids From_n, A_W_n and A_H_n.
		Response.Write(vbTab & vbTab & vbTab & "var S=ID==0?$(':checkbox[name=""A_Ads""]'):$('#A_Ads_'+ID);" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & "var W,H;" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & "$('#BatchSubmit').empty();" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & "for(var i=0;i<S.length;i++)" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & "{" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & "    W=$('#A_W_'+S[i].value).val();H=$('#A_H_'+S[i].value).val();" & vbCr)
		' A row is posted only when its width or height differs from the ovalue attribute that
		' holds the value first rendered. Changed rows are cloned into the hidden form, and the
		' typed values are copied into the clones.
		Response.Write(vbTab & vbTab & vbTab & vbTab & "if(W!=$('#A_W_'+S[i].value).attr('ovalue') || H!=$('#A_H_'+S[i].value).attr('ovalue'))" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & vbTab & "{" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & vbTab & vbTab & "S[i].checked=true;" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & vbTab & vbTab & "$('#From_'+S[i].value).clone().prependTo(""#BatchSubmit"");" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & vbTab & "    $('#A_W_'+S[i].value,'#BatchSubmit').val(W);" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & vbTab & "    $('#A_H_'+S[i].value,'#BatchSubmit').val(H);" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & vbTab & "}" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & "}" & vbCr)
		' If no row changed, the hidden form is still empty, so nothing is submitted.
		Response.Write(vbTab & vbTab & vbTab & "if($('#BatchSubmit').html()==''){alert('数据没有改动过，无需保存！');return;}" & vbCr)
		Response.Write(vbTab & vbTab & "    $('input[name=""A_Ads""]','#BatchSubmit').attr('checked',true);" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & "$('#BatchSubmit').submit();" & vbCr)
		Response.Write(vbTab & vbTab & " }" & vbCr)
		Response.Write(vbTab & vbTab & " var Alls=true;" & vbCr)
		Response.Write(vbTab & vbTab & " function All(){$('input[name=""A_Ads""]').attr('checked',Alls);Alls=!Alls;}" & vbCr)
		Response.Write(vbTab & " //-->" & vbCr)
		Response.Write(vbTab & "</script>" & vbCr)
		' The hidden form posts back with act=save plus the current template and type, so
		' Page_Load reloads the same size list before Save runs.
		Response.Write(vbTab & "<form id=""BatchSubmit"" name=""BatchSubmit"" method=""post"" action=""?act=save&template=")
		Response.Write(Template)
		Response.Write("&a_type=")
		Response.Write(A_Type)
		Response.Write(""" style=""display:none""></form>" & vbCr)
		Response.Write(vbTab & "<table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"" class=""M_B8"">" & vbCr)
		Response.Write(vbTab & "  <tr>" & vbCr)
		Response.Write(vbTab & vbTab & "<td height=""31"" background=""Images/Li_1.gif"" class=""Li_Top"">" & vbCr)
		Response.Write(vbTab & vbTab & "当前位置：首页 " & vbCr)
		Response.Write(vbTab & vbTab & "&gt; 广告管理 &gt; 图片广告尺寸</td>" & vbCr)
		Response.Write(vbTab & "  </tr>" & vbCr)
		Response.Write(vbTab & "</table>" & vbCr)
		Response.Write(vbTab & "<div class=""Li_Lm"">" & vbCr)
		Response.Write(vbTab & vbTab & "<ul><li><a href=""javascript:void(0);"" onClick=""Save(0);return false;"">保存</a></li>" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & "<li>选择模板：" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & "  <select name=""Template"" id=""Template"" onChange=""ChangeTemplate(this.value);"">" & vbCr)
		Response.Write("                ")
		For Each TemplateNode In XmlDoc.DocumentElement.SelectNodes("template")
			Response.Write("<option value=""" & TemplateNode.Attributes("t_id").Value & """")
			If Template = CInt(TemplateNode.Attributes("t_id").Value) Then Response.Write(" selected ")
			Response.Write(">" & TemplateNode.Attributes("t_name").Value & "</option>")
		Next 
		Response.Write("              </select>" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & "广告类型" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & "<select name=""A_Type"" id=""A_Type"">" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & vbTab & "<option value=""0"" ")
		If A_Type=0 Then Response.Write("selected")
		Response.Write(" >图片广告</option>" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & vbTab & "<option value=""1"" ")
		If A_Type=1 Then Response.Write("selected")
		Response.Write(" >代码广告</option>" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & "</select>" & vbCr)
		' Switching template or ad type reloads the page through the query string and returns to
		' page 1.
		Response.Write(vbTab & vbTab & vbTab & "<input type=""button"" value=""确定"" onClick=""location='?template='+$('#Template').val()+'&A_Type='+$('#A_Type').val();""/>" & vbCr)
		Response.Write(vbTab & vbTab & "  </li>" & vbCr)
		Response.Write(vbTab & vbTab & vbTab & "<div class=""clr""></div>" & vbCr)
		Response.Write(vbTab & vbTab & "</ul>" & vbCr)
		Response.Write(vbTab & vbTab & "<div class=""clr""></div>" & vbCr)
		Response.Write(vbTab & "</div>" & vbCr)
		Response.Write(vbTab & "<table width=""99%"" border=""0"" align=""center"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#BCCFE6"">" & vbCr)
		Response.Write(vbTab & "  <tr class=""Li_LB3"">" & vbCr)
		Response.Write(vbTab & vbTab & "<td width=""40""><a href=""javascript:void(0);"" onClick=""All();"">全选</a></td>" & vbCr)
		Response.Write(vbTab & vbTab & "<td width=""50"">广告位</td>" & vbCr)
		Response.Write(vbTab & vbTab & "<td>宽</td>" & vbCr)
		Response.Write(vbTab & vbTab & "<td width=""300"">高</td>" & vbCr)
		Response.Write(vbTab & vbTab & "<td width=""180"">操作</td>" & vbCr)
		Response.Write(vbTab & "  </tr>" & vbCr)
		Dim FileURL As String,GV_Page As Short,Page As Short,SubArray() As String,PageSize As Short,Page_Count As Short
		' GV_Page is the number of slots shown per page, and PageSize is the number of page links
		' shown in the pager.
		PageSize=10:GV_Page=20:Page=YTGlobal.Strint(Request.QueryString("Page")) : If Page<1 Then Page=1
		FileURL = "?template="& Template & "&A_Type=" & A_Type & "&Page="
		' The page count is rounded up, for example 45 slots make 45 \ 20 = 2, plus 1 for the
		' remainder, so 3 pages.
		If (AdCount Mod GV_Page)=0 Then
		  Page_Count = AdCount \ GV_Page
		Else
		  Page_Count = (AdCount \ GV_Page) + 1
		End If 
		If Page>Page_Count Then Page=Page_Count
		Dim BeginNum As Short,EndNum As Short,i As Double
		' Rows start at index 1, so page 2 covers slots 21 to 40. Entry 0 of TempArray is never
		' shown, but Save still writes it back unchanged.
		BeginNum=(Page-1)*GV_Page+1
		EndNum=Page*GV_Page
		' The last page stops at the final array index, even if AdCount is larger than the stored
		' list.
		If EndNum>UBound(TempArray) Then EndNum=UBound(TempArray)
		For i=BeginNum To Val(EndNum)
			SubArray=split(TempArray(i), "|")
			' Listing stops at the first entry that does not split into exactly a width and a
			' height.
			If UBound(SubArray) <> 1 Then SubArray = Nothing : Exit For
			Response.Write(vbTab & "  <tr class=""Li_LB4"" id=""From_")
			Response.Write(i)
			Response.Write(""" onMouseOut=""this.style.background='#FFFFFF';"" onMouseOver=""this.style.background='#F4F7FA';"">" & vbCr)
			Response.Write(vbTab & vbTab & "<td><input name=""A_Ads"" type=""checkbox"" id=""A_Ads_")
			Response.Write(i)
			Response.Write(""" value=""")
			Response.Write(i)
			Response.Write(""" /></td>" & vbCr)
			Response.Write(vbTab & vbTab & "<td>")
			Response.Write(i)
			Response.Write("</td>" & vbCr)
			Response.Write(vbTab & vbTab & "<td><input name=""A_W_")
			Response.Write(i)
			Response.Write(""" type=""text"" id=""A_W_")
			Response.Write(i)
			Response.Write(""" value=""")
			Response.Write(SubArray(0))
			Response.Write(""" ovalue=""")
			Response.Write(SubArray(0))
			' Key presses strip non-digits, and maxlength limits each size to four characters.
			Response.Write(""" size=""6"" maxlength=""4"" onKeyUp=""this.value=this.value.replace(/\D/g,'')"" /></td>" & vbCr)
			Response.Write(vbTab & vbTab & "<td><input name=""A_H_")
			Response.Write(i)
			Response.Write(""" type=""text"" id=""A_H_")
			Response.Write(i)
			Response.Write(""" value=""")
			Response.Write(SubArray(1))
			Response.Write(""" ovalue=""")
			Response.Write(SubArray(1))
			Response.Write(""" size=""6"" maxlength=""4"" onKeyUp=""this.value=this.value.replace(/\D/g,'')"" /></td>" & vbCr)
			Response.Write(vbTab & vbTab & "<td><a href=""javascript:void(0);"" onClick=""Save(")
			Response.Write(i)
			Response.Write(");"">保存</a></td>" & vbCr)
			Response.Write(vbTab & "  </tr>" & vbCr)
		Next
		SubArray=Nothing : TempArray=Nothing
		Response.Write(vbTab & "</table>" & vbCr)
		'模块列表分页代码  Start
		Dim PageTempNum As Short,J As Short,PageIndex As Double
		If Page_Count>1 Then
		Response.Write("<div class=""Li_Next""><div class=""Li_Next_Text"">")
		If Page>1 Then
			Response.Write(" <a href=""" & FileURL & "1"">首页</a> <a href=""" & FileURL & (Page-1) & """>上一页</a> ")
		Else
			Response.Write(" <a href=""#"">首页</a> <a href=""#"">上一页</a> ")
		End If
		' The pager window centres on the current page. With Page=7 of 30, the start is 2 and the
		' end is 11; because 11-10 < 2, the start drops to 1, giving links 1 to 11.
		PageTempNum=Page-(PageSize\2)
		If PageTempNum<1 Then PageTempNum=1
		J=PageTempNum+PageSize-1
		If Page_Count<=J Then J=Page_Count
		If J-PageSize<PageTempNum Then PageTempNum=J-PageSize
		If PageTempNum<1 Then PageTempNum=1
		For PageIndex=PageTempNum To Val(J)
			If Page=PageIndex Then
				Response.Write(" <font color=""#FF0000""><strong>" & PageIndex & "</strong></font> ")
			Else
				Response.Write(" <a href=""" & FileURL & PageIndex & """>" & PageIndex & "</a> ")
			End If
		Next
		If Page<Page_Count Then
			Response.Write(" <a href=""" & FileURL & (Page+1) & """>下一页</a> <a href=""" & FileURL & Page_Count & """>尾页</a>")
		Else
			Response.Write(" <a href=""#"">下一页</a> <a href=""#"">尾页</a> ")
		End If
		Response.Write("</div></div>")
		End If
		Response.Write("<br />" & vbCr)
		Response.Write("</body>" & vbCr)
		Response.Write("</html>")
End Sub

Sub Save()
' The template id is checked again, because the posted request could name a template that no
' longer exists in the cached list.
If XmlDoc.DocumentElement.SelectSingleNode("template[@t_id='" & Template & "' and @t_type='0']") Is Nothing Then XmlDoc = Nothing : TempArray = Nothing : Response.Write("<script>alert('非法提交');history.go(-1);</script>") : Response.End
Dim I As Integer, J As Integer, B As Object

'更新模板
If YTGlobal.ReplaceTitle(Request.Form("A_Ads")) <> "" Then
	' The loop runs once per posted A_Ads value, and each value is the slot index of a changed
	' row.
	For I = 1 To split(Request.Form("A_Ads").ToString(), ",").Length
		J=YTGlobal.Strint(Request.Form.GetValues("A_Ads")(i-1))
		' Only the posted slots are overwritten; both numbers pass through Strint before being
		' stored as "width|height".
		TempArray(J) = YTGlobal.Strint(Request.Form("A_W_" & J)) & "|" & YTGlobal.Strint(Request.Form("A_H_" & J))
	Next
End if
B=""
' Every entry, including index 0 and entries never displayed, is rejoined. For example,
' {"a","100|60"} builds "‖a‖100|60", and Mid(B,2) then drops the leading separator to give
' "a‖100|60".
For I = 0 To UBound(TempArray)
	B = B & "‖" & TempArray(I)
Next
B = Mid(B,2)
TempArray = Nothing

' The ad type chooses the column, T_PicAdSize or T_DmAdSize, matching the attribute the list was
' read from. Single quotes in the string are doubled.
If A_Type = 0 Then
DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "template] Set T_PicAdSize='" & Replace(CStr(B), "'", "''") & "' Where T_ID = " & Template)
Else
DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "template] Set T_DmAdSize='" & Replace(CStr(B), "'", "''") & "' Where T_ID = " & Template)
End If
' After the alert, the browser returns to the referring URL. The URL is JavaScript-encoded so it
' can sit inside the quoted script string.
Response.Write("<script>alert('修改成功!');location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>")
End Sub
End Class
