Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports VelroLor.Data.DbHelper
Imports System.Configuration.ConfigurationManager

''' <summary>
''' Serves one admin page that shows an editor form for a single page of a template and, when that
''' form is posted back, saves the edited fields.
''' </summary>
Public Class Admin_ComTemplateEdit
    Inherits System.Web.UI.Page

    Dim Dr As SqlDataReader
    Dim Dt As DataTable

    ''' <summary>
    ''' Flow: check login and permission, resolve the template folder from the cached list, choose
    ''' the field set for the page name, then either save the posted fields (postback) or render the
    ''' form filled from the template's HTML file.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Call Comm.Admin.CheckLogin()
        ' An empty permission key is checked. On failure, only the message ("You have no
        ' permission to manage templates!") is written and nothing else runs.
        If Comm.Admin.CheckPermissions("") = False Then Response.Write("您无权管理模板！"): Exit Sub

        Dim HtmlUpDate As String = ""
        Dim DataUpDate As String = ""
        Dim pd As Integer = Comm.YTGlobal.Strint(Request.QueryString("Default"))
        Dim id As Integer = Comm.YTGlobal.Strint(Request.QueryString("ID"))
        ' The page name is lower-cased, so "NewsList" and "newslist" select the same case below.
        ' The same value is later used in the SQL filters and in the file name.
        Dim pn As String = LCase(Comm.YTGlobal.ReplaceTitle(Request.QueryString("P")))
        ' The XPath compares c_id with the integer from Strint, so a non-numeric ID becomes
        ' whatever number Strint returns rather than breaking the selector.
        Dim xNode As System.Xml.XmlNode = Comm.YTGlobal.LoadCacheList("comtemplate").DocumentElement.SelectSingleNode("comtemplate[@c_id='" & id & "']")
        Dim f As String, t As String
        ' f (the folder) and t (the display name) are needed for the file path and the breadcrumb.
        ' Without a matching node, the request ends with an empty response.
        If Not (xNode Is Nothing) Then
            f = xNode.Attributes("c_folder").Value
            t = xNode.Attributes("c_name").Value
            xNode = Nothing
        Else
            Exit Sub
        End If

        ' pName and pInfo are parallel ∮-separated lists of field labels and help texts, matched
        ' by index. The base has four labels and three separators, which gives four entries each.
        ' Every case appends the same number of entries to both lists. For example, productlist
        ' adds three labels and "∮help∮∮", giving seven each.
        Dim pName As String = "网站标题∮网站关键词∮网站描述∮模板内容"
        Dim pInfo As String = "∮∮∮"
        Dim Title As String
        Select Case pn
            Case "contact"
                Title = "联系我们"
            Case "productlist"
                Title = "产品列表"
                pName = pName & "∮排序∮返回字段∮默认返回记录数"
                pInfo = pInfo & "∮排序条件格式 参数:值:排序方式（以回车分隔）<br />∮∮"
            Case "product"
                Title = "产品显示"
            Case "productorder"
                Title = "产品订单"
            Case "newslist"
                Title = "新闻列表"
                pName = pName & "∮排序∮返回字段∮默认返回记录数"
                pInfo = pInfo & "∮排序条件格式 参数:值:排序方式（以回车分隔）<br />∮∮"
            Case "news"
                Title = "新闻显示"
            Case "couponslist"
                Title = "优惠券列表"
                pName = pName & "∮排序∮返回字段∮默认返回记录数"
                pInfo = pInfo & "∮排序条件格式 参数:值:排序方式（以回车分隔）<br />∮∮"
            Case "coupons"
                Title = "优惠券显示"
            Case "message"
                Title = "站内留言"
                pName = pName & "∮默认返回记录数"
                pInfo = pInfo & "∮"
            Case "photoslist"
                Title = "相册列表"
                pName = pName & "∮返回字段∮默认返回记录数"
                pInfo = pInfo & "∮∮"
            Case "photos"
                Title = "相册显示"
            Case "about"
                Title = "公司简介"
            Case "comments"
                Title = "点评"
                pName = pName & "∮查询条件∮返回字段∮默认返回记录数"
                pInfo = pInfo & "∮查询条件格式 接受参数名:数据类型:查询条件表达式（接受值用{@value@}表示）<br />（每个查询条件以回车分隔）<br />∮∮"
            ' Any unrecognised page name falls back to "index", so the home page template is read
            ' and written instead.
            Case Else
                pn = "index"
                Title = "首页"
        End Select

        ' A postback is recognised by a non-empty Submit field, which is the button rendered at
        ' the end of the form.
        If Request.Form("Submit") <> "" Then
            Dim sFormValue As String = ""
            Dim i As String

            ' Collects every form field whose name contains "template_" in any case, in the order
            ' the browser posts them. This is the Template_0, Template_1… order of the rendered
            ' form. Each value is cleaned by AdminReplace and followed by a ∮.
            For Each i In Request.Form
                If InStr(LCase(i), "template_") Then
                    sFormValue = sFormValue & Comm.YTGlobal.AdminReplace(Request.Form(i)) & "∮"
                End If
            Next

            Dim Up As Integer = Comm.YTGlobal.Strint(Request.Form("UP"))
            ' Drops the ∮ appended after the last value, so the stored text has exactly one
            ' separator between fields.
            sFormValue = Left(sFormValue, sFormValue.Length - 1)
            ' Looks up the saved row for this template (D_Type 2), template ID and page name. Its
            ' existence decides between update and insert.
            Dt = ExecuteDataset("Select D_Text,D_DataUpDate From [" & AppSettings("TablePrefix") & "TemplateData] Where D_Type=2 And D_TID=" & id & " And D_PageName='" & pn & "'").Tables(0)
            If Dt.Rows.Count > 0 Then
                ' The string loop variable i is reused here to hold the previously saved D_Text.
                i = Dt.Rows(0)("D_Text").ToString
                DataUpDate = Dt.Rows(0)("D_DataUpDate").ToString
                Dt.Clear()
                ' Up comes from the UP radio buttons: 0 cache, 1 database, 2 restore. Any other
                ' number takes the restore path.
                Select Case Up
                    Case 0
                        ' Cache: stamps the HTML update time and writes the posted text to the
                        ' page's HTML file. Doubled single quotes are collapsed to one before
                        ' writing, while the database path stores the text unchanged.
                        ExecuteNonQuery("UpDate [" & AppSettings("TablePrefix") & "TemplateData] Set D_HtmlUpDate=getdate() Where D_Type=2 And D_TID=" & id & " And D_PageName='" & pn & "'")
                        Comm.YTGlobal.WriteFile("Resource/ComTemplate/" & f & "/" & pn & ".html", Replace(sFormValue, "''", "'"))
                    Case 1
                        ' Database: stores the posted text in D_Text and stamps D_DataUpDate. The
                        ' HTML file is not touched.
                        ExecuteNonQuery("UpDate [" & AppSettings("TablePrefix") & "TemplateData] Set D_DataUpDate=getdate(),D_Text='" & sFormValue & "' Where D_Type=2 And D_TID=" & id & " And D_PageName='" & pn & "'")
                    Case Else
                        ' Restore: the posted values are ignored. The saved D_Text is written back
                        ' to the HTML file, and the HTML time is set to the database time, so both
                        ' times then match.
                        ExecuteNonQuery("UpDate [" & AppSettings("TablePrefix") & "TemplateData] Set D_HtmlUpDate='" & DataUpDate & "' Where D_Type=2 And D_TID=" & id & " And D_PageName='" & pn & "'")
                        Comm.YTGlobal.WriteFile("Resource/ComTemplate/" & f & "/" & pn & ".html", i)
                End Select
            Else
                ' No row exists yet, so one is inserted holding the posted text. Up 1 stamps only
                ' the database time. Every other value, including 2 since there is nothing to
                ' restore, stamps the HTML time and also writes the file.
                Dt.Clear()
                Dim sqlStr As String = "Insert Into [" & AppSettings("TablePrefix") & "TemplateData] (D_Type,D_TID,D_PageName,D_Text"
                Dim SubSql As String = "(2," & id & ",'" & pn & "','" & sFormValue & "'"
                If Up = 1 Then
                    sqlStr = sqlStr & ",D_DataUpDate"
                    SubSql = SubSql & ",getdate()"
                Else
                    sqlStr = sqlStr & ",D_HtmlUpDate"
                    SubSql = SubSql & ",getdate()"
                    Comm.YTGlobal.WriteFile("Resource/ComTemplate/" & f & "/" & pn & ".html", Replace(sFormValue, "''", "'"))
                End If
                sqlStr = sqlStr & ") values " & SubSql & ")"
                ExecuteNonQuery(sqlStr)
            End If
            ' Rebuilds the cached XML list from the whole TemplateData table, so the change is
            ' visible to code reading "TemplateDataList".
            Comm.YTGlobal.DataToXml("Select D_ID,D_TID,D_CategoryID,D_CategoryPID,D_PageName,D_Default,D_Type From [" & AppSettings("TablePrefix") & "TemplateData]", "TemplateData", "TemplateDataList")
            ' Sends the browser back to this editor for the same ID and page, which renders the
            ' form again through the non-postback branch.
            Response.Write("<script>location='" & "Admin_ComTemplateEdit.aspx?ID=" & id & "&P=" & pn & "';</script>")
        Else
            pd = -1
            ' The form is filled from the HTML file, not the database. When the file text is
            ' empty, both times show "暂无" ("none yet") and the database row is not read.
            Dim sFormValue As String = Comm.YTGlobal.ReadFile("Resource/ComTemplate/" & f & "/" & pn & ".html")
            If sFormValue = "" Then
                HtmlUpDate = "暂无"
                DataUpDate = "暂无"
            Else
                Dt = ExecuteDataset("Select D_HtmlUpDate,D_DataUpDate,D_Default From [" & AppSettings("TablePrefix") & "TemplateData] Where D_Type=2 And D_TID=" & id & " And D_PageName='" & pn & "'").Tables(0)
                If Dt.Rows.Count > 0 Then
                    HtmlUpDate = Dt.Rows(0)("D_HtmlUpDate").ToString
                    DataUpDate = Dt.Rows(0)("D_DataUpDate").ToString
                    pd = Dt.Rows(0)("D_Default")
                End If
                Dt.Dispose()
            End If

            Dim aFormValue() As String
            ' Pads the file text so the split always has enough entries for every label. For the
            ' index page (4 labels), Space(4) & "∮∮∮" becomes seven ∮. An empty file then splits
            ' into eight empty strings. A file holding "a∮b∮c∮d" gives a, b, c, d followed by
            ' empty entries.
            aFormValue = Split(sFormValue & Replace(Space(UBound(Split(pName, "∮")) + 1) & "∮∮∮", " ", "∮"), "∮")
            Dim i As Integer
            ' Encodes each value so template markup appears as text inside the textareas and value
            ' attributes instead of being parsed as page HTML.
            For i = 0 To UBound(aFormValue)
                aFormValue(i) = Server.HtmlEncode(aFormValue(i))
            Next

            Response.Write("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCr)
            Response.Write("<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCr)
            Response.Write("<head>" & vbCr)
            Response.Write("<meta http-equiv=""Content-Type"" content=""text/html; charset=gb2312"" />" & vbCr)
            Response.Write("<script language=""javascript"" src=""../js/jquery.js""></script>" & vbCr)
            Response.Write("<script language=""javascript"" src=""../js/CreateSelect.js""></script>" & vbCr)
            Response.Write("<LINK rel=""stylesheet"" type=""text/css"" href=""Css/style.css""> " & vbCr)
            Response.Write("</head>" & vbCr)
            Response.Write("<body>" & vbCr)
            Response.Write("	<table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"" class=""M_B8"">" & vbCr)
            Response.Write("	  <tr>" & vbCr)
            Response.Write("		<td height=""31"" background=""Images/Li_1.gif"" class=""Li_Top"">" & vbCr)
            Response.Write("		当前位置：首页 &gt; <a href=""Admin_ComTemplate.aspx"">模板风格</a>" & vbCr)
            ' t is the template name taken from the cached node.
            Response.Write("		&gt; <a href=""Admin_ComTemplate.aspx?id=" & id & """>" & t & "</a>" & vbCr)
            Response.Write("		&gt; 编 辑 (<font color=red>" & Title & "</font>) 模 板</td>" & vbCr)
            Response.Write("	  </tr>" & vbCr)
            Response.Write("	</table>" & vbCr)
            Response.Write("	<form name=""form1"" method=""post"">" & vbCr)
            Response.Write("		<table width=""99%"" border=""0"" align=""center"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#BCCFE6"">" & vbCr)
            ' aInfo gets one extra trailing ∮, giving it one more entry than aName. Field i is
            ' named Template_i, which the postback loop depends on to keep the saved order.
            Dim aName() As String = Split(pName, "∮")
            Dim aInfo() As String = Split(pInfo & "∮", "∮")
            If IsArray(aName) Then
                For i = 0 To UBound(aName)
                    ' The "返回字段" (returned fields) label gets a single-line input. "默认返回记录数"
                    ' (default record count) gets a short input. Every other label gets a
                    ' resizable textarea with its help text from aInfo(i).
                    If aName(i) = "返回字段" Then
                        Response.Write("<tr><td class=""Li_LB1"">返回字段：</td><td class=""Li_LB2"">" & _
                                        "<input name=""Template_" & i & """  id=""Template_" & i & """ type=""text"" size=""60"" value=""" & aFormValue(i) & """ /></td>" & _
                                        "<td valign=""top"" class=""Li_LB2"">用" & Chr(-24144) & "," & Chr(-24143) & "分割</td></tr>")
                    ElseIf aName(i) = "默认返回记录数" Then
                        Response.Write("<tr><td class=""Li_LB1"">默认返回记录数：</td><td class=""Li_LB2"">" & _
                                        "<input name=""Template_" & i & """  id=""Template_" & i & """ type=""text"" size=""6"" value=""" & aFormValue(i) & """ /></td>" & _
                                        "<td valign=""top"" class=""Li_LB2""></td></tr>")
                    Else
                        Response.Write("<tr><td width=""150"" class=""Li_LB1"">" & aName(i) & "：</td><td class=""Li_LB2"">" & _
                                        "<textarea name=""Template_" & i & """ rows=""5"" id=""Template_" & i & """>" & aFormValue(i) & "</textarea>" & _
                                        "<img src=""../images/minus.gif"" style=""cursor:pointer"" onclick=""Minus(this);""/>" & _
                                        "<img src=""../images/plus.gif"" style=""cursor:pointer"" onclick=""Plus(this);""/></td>" & _
                                        "<td valign=""top"" class=""Li_LB2"" width=""300"">" & aInfo(i) & "</td></tr>")
                    End If
                Next
            End If
            aFormValue = Nothing
            aName = Nothing
            aInfo = Nothing
            Response.Write("		 <tr>" & vbCr)
            Response.Write("		   <td class=""Li_LB1"">更新类型：</td>" & vbCr)
            ' The radio values 0, 1 and 2 match the Select Case on Up during postback. Cache (0)
            ' is checked by default.
            Response.Write("		   <td class=""Li_LB2""><input name=""UP"" type=""radio"" value=""0"" checked=""checked"" />" & vbCr)
            Response.Write("		     缓存" & vbCr)
            Response.Write("	           <input type=""radio"" name=""UP"" value=""1"" />" & vbCr)
            Response.Write("	           数据库" & vbCr)
            Response.Write("	           <input type=""radio"" name=""UP"" value=""2"" />" & vbCr)
            Response.Write("           还原</td>" & vbCr)
            ' Shows the times read from the database row, or "暂无" when there is no file or row.
            Response.Write("		   <td class=""Li_LB2"">缓存更新时间：" & HtmlUpDate & "<br />" & vbCr)
            Response.Write("		     数据库更新时间：" & DataUpDate & "</td>" & vbCr)
            Response.Write("		 </tr>" & vbCr)
            Response.Write("		 <tr>" & vbCr)
            Response.Write("		   <td colspan=""3"" align=""center"" class=""Li_LB4"">" & vbCr)
            Response.Write("	  	   <input name=""Submit"" type=""submit"" class=""Ok_Input"" value=""提交"">" & vbCr)
            Response.Write("		   </td>" & vbCr)
            Response.Write("		 </tr>" & vbCr)
            Response.Write("		</table>" & vbCr)
            Response.Write("	</form>" & vbCr)
            Response.Write("	<script language=""javascript"">" & vbCr)
            Response.Write("	<!--//" & vbCr)
            Response.Write("		$(function(){" & vbCr)
            Response.Write("			$.each($('textarea'), function(i, n){" & vbCr)
            ' After load, each textarea is stretched to its cell's height minus 6px when the cell
            ' is taller. Its width is set to the cell width minus 50px to leave room for the two
            ' buttons.
            Response.Write("				if($(n).parent().height()>$(n).height()+6){$(n).height($(n).parent().height()-6);}" & vbCr)
            Response.Write("				$(n).width($(n).parent().width()-50);" & vbCr)
            Response.Write("			}); " & vbCr)
            Response.Write("		});" & vbCr)
            ' Minus shrinks the textarea before the clicked icon by 200px, but only while it is
            ' taller than 200px. Plus grows it by 200px with no limit.
            Response.Write("		function Minus(T){if($(T).prevAll('textarea').height()>200)$(T).prevAll('textarea').height($(T).prevAll('textarea').height()-200);}" & vbCr)
            Response.Write("		function Plus(T){$(T).prevAll('textarea').height($(T).prevAll('textarea').height()+200);}" & vbCr)
            Response.Write("	//-->" & vbCr)
            Response.Write("	</script>" & vbCr)
            Response.Write("</body>" & vbCr)
            Response.Write("</html>" & vbCr)
        End If

    End Sub

End Class
