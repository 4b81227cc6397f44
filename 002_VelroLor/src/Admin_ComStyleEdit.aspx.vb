Partial Public Class Admin_ComStyleEdit
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Declared at class level alongside Dt, but no code shown here reads or assigns Dr.
    ''' </summary>
    Dim Dr As SqlClient.SqlDataReader
    ''' <summary>
    ''' Holds the result table of each TemplateData lookup; after each use it is cleared and set to
    ''' Nothing, so it is only meaningful between a query and that cleanup.
    ''' </summary>
    Dim Dt As DataTable

    ''' <summary>
    ''' Handles both modes of the page: a post with a Submit value saves or deletes and then
    ''' redirects, while any other request builds the whole edit form by hand with Response.Write.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim i As Integer = 0
        VelroLor.Comm.Admin.CheckLogin(i, ",0,")
        ' When the permission check fails, only the message is written and the handler exits, so
        ' no template data is read or changed.
        If VelroLor.Comm.Admin.CheckPermissions("") = False Then Response.Write("您无权管理模板！") : Exit Sub

        Dim dataUpDate As String = ""
        Dim htmlUpDate As String = ""
        Dim thisDefault As Integer = VelroLor.Comm.YTGlobal.Strint(Request.QueryString("Default"))
        Dim TID As Integer = VelroLor.Comm.YTGlobal.Strint(Request.QueryString("ID"))
        ' Lowercasing makes the Select Case below match regardless of case; any unrecognised or
        ' empty name falls to Case Else and becomes "company".
        Dim ThisPageName As String = LCase(VelroLor.Comm.YTGlobal.ReplaceTitle(Request.QueryString("P")))

        ' Only a cached template node whose t_id equals the requested ID and whose t_type is 1 is
        ' accepted; if none matches, the page ends with an empty response.
        Dim xdoc As Xml.XmlNode = VelroLor.Comm.YTGlobal.LoadCacheList("template").DocumentElement.SelectSingleNode("template[@t_id='" & TID & "' and @t_type='1']")
        If xdoc Is Nothing Then Exit Sub
        Dim ThisFolder As String = xdoc.Attributes("t_folder").Value
        Dim ThisName As String = xdoc.Attributes("t_name").Value
        xdoc = Nothing

        ' The ∮-separated labels decide how many Template_ fields are rendered and the order of
        ' the saved text; the base list has 4 labels and "comlist" adds 4 more, giving 8.
        Dim ThisTitle As String = "网站标题∮网站关键词∮网站描述∮模板内容"
        ' Holds one remark slot per label: "∮∮∮" gives 4 empty remarks for the 4 base labels, and
        ' each case below appends as many slots as labels it adds.
        Dim ThisTitleRemark As String = "∮∮∮"
        Dim ThisPageTitle As String
        Select Case ThisPageName
            Case "comlist"
                ThisPageTitle = "商铺列表页"
                ThisTitle &= "∮查询条件∮排序∮返回字段∮默认返回记录数"
                ThisTitleRemark &= "∮查询条件格式 接受参数名:数据类型:查询条件表达式（接受值用{@value@}表示）<br />（每个查询条件以回车分隔）<br />∮排序条件格式 参数:值:排序方式（以回车分隔）<br />∮∮"
            Case "comcouponslist"
                ThisPageTitle = "优费券列表页"
                ThisTitle &= "∮排序∮返回字段∮默认返回记录数"
                ThisTitleRemark &= "∮排序条件格式 参数:值:排序方式（以回车分隔）<br />∮∮"
            Case "comproductlist"
                ThisPageTitle = "产品列表页"
                ThisTitle &= "∮排序∮返回字段∮默认返回记录数"
                ThisTitleRemark &= "∮排序条件格式 参数:值:排序方式（以回车分隔）<br />∮∮"
            Case "comproduct"
                ThisPageTitle = "产品首页"
            Case Else
                ' The page name is rewritten here so the static file name and the database rows
                ' for unknown pages are all keyed as "company".
                ThisPageName = "company"
                ThisPageTitle = "首页"
        End Select

        If Request.Form("Submit") <> "" Then

            Dim ThisText As String = ""
            For Each thekey As String In Request.Form
                ' Any form key containing "template_" in any case is joined with ∮; the saved
                ' field order is the key order in Request.Form, so it lines up with ThisTitle only
                ' while the inputs post in rendered order.
                If InStr(LCase(thekey), "template_") <> 0 Then '获取所有提交事件为Template_的Form域的值，并加入到一起
                    ThisText = ThisText & VelroLor.Comm.YTGlobal.AdminReplace(Request.Form(thekey)) & "∮"      '已经利用[∮]所以页面的代码将不再有冲突所以不用在替换代码，否则保存格式不对
                End If
            Next

            ' The radio values map to the form labels: 0 updates the static file (cache), 1
            ' updates the database copy, and any other value restores the file from the database.
            Dim upDateValue As Integer = VelroLor.Comm.YTGlobal.Strint(Request.Form("UP"))

            ' With no Template_ fields posted, ThisText is empty and Left is called with -1, which
            ' throws.
            ThisText = Left(ThisText, ThisText.Length - 1) '截去多加的[∮]

            ' A joined text starting with "del" (for example a site title of "delete") removes
            ' this page's static file and its database row instead of saving.
            If Left(ThisText, 3) = "del" Then
                If System.IO.File.Exists(Server.MapPath(System.Configuration.ConfigurationManager.AppSettings("WebPath") & "Resource/ComStyle/" & ThisFolder & "/" & ThisPageName & ".html")) Then System.IO.File.Delete(Server.MapPath(System.Configuration.ConfigurationManager.AppSettings("WebPath") & "Resource/ComStyle/" & ThisFolder & "/" & ThisPageName & ".html")) '删除静态文件   
                VelroLor.Data.DbHelper.ExecuteNonQuery("Delete From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Where D_Type=1 And D_TID=" & TID & " And D_PageName='" & ThisPageName & "'")
            Else

                '判断是否存在更新时间，读取出原有的html
                Dt = VelroLor.Data.DbHelper.ExecuteDataset("Select D_Text,D_DataUpDate From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Where D_Type=1 And D_TID=" & TID & " And D_PageName='" & ThisPageName & "'").Tables(0)

                ' The existing row supplies the stored text and its data timestamp, which the
                ' restore case needs.
                If Dt.Rows.Count > 0 Then '存在
                    Dim dataText As String = Dt.Rows(0)("D_Text").ToString
                    dataUpDate = Dt.Rows(0)("D_DataUpDate").ToString
                    Dt.Clear()
                    Dt = Nothing
                    Select Case upDateValue
                        ' Cache update: only D_HtmlUpDate is stamped and the submitted text goes
                        ' to the static file, so D_Text keeps the older database copy. Doubled
                        ' single quotes are turned back into single ones for the file, while
                        ' database statements use the text as is.
                        Case 0
                            VelroLor.Data.DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Set D_HtmlUpDate=getdate() Where D_Type=1 And D_TID=" & TID & " And D_PageName='" & ThisPageName & "'")
                            VelroLor.Comm.YTGlobal.WriteFile("Resource/ComStyle/" & ThisFolder & "/" & ThisPageName & ".html", ThisText.Replace("''", "'"))
                        ' Database update: D_Text and D_DataUpDate change, but the static file is
                        ' left as it was.
                        Case 1
                            VelroLor.Data.DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Set D_DataUpDate=getdate(),D_Text='" & ThisText & "' Where D_Type=1 And D_TID=" & TID & " And D_PageName='" & ThisPageName & "'")
                        ' Restore: the submitted text is discarded, the stored D_Text is written
                        ' back to the file, and D_HtmlUpDate is set to the stored data timestamp
                        ' so both dates match.
                        Case Else
                            VelroLor.Data.DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Set D_HtmlUpDate='" & dataUpDate & "' Where D_Type=1 And D_TID=" & TID & " And D_PageName='" & ThisPageName & "'")
                            VelroLor.Comm.YTGlobal.WriteFile("Resource/ComStyle/" & ThisFolder & "/" & ThisPageName & ".html", dataText)
                    End Select
                Else

                    Dt.Clear()
                    Dt = Nothing

                    ' The column list and the value list are built in parallel and closed
                    ' together, and only one of the two timestamp columns is filled.
                    Dim SqlDefault As String
                    Dim SqlValue As String
                    SqlDefault = "Insert Into [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] (D_Type,D_TID,D_PageName,D_Text"
                    SqlValue = "(1," & TID & ",'" & ThisPageName & "','" & ThisText & "'"
                    ' With no existing row, any value other than 1 (including restore) behaves
                    ' like a cache update: it stamps D_HtmlUpDate and writes the file.
                    If upDateValue = 1 Then
                        SqlDefault = SqlDefault & ",D_DataUpDate"
                        SqlValue = SqlValue & ",getdate()"
                    Else
                        SqlDefault = SqlDefault & ",D_HtmlUpDate"
                        SqlValue = SqlValue & ",getdate()"
                        VelroLor.Comm.YTGlobal.WriteFile("Resource/ComStyle/" & ThisFolder & "/" & ThisPageName & ".html", ThisText.Replace("''", "'"))
                    End If
                    ' For example, with TID 5, page "comlist" and UP 1, this gives "...
                    ' (D_Type,D_TID,D_PageName,D_Text,D_DataUpDate) values
                    ' (1,5,'comlist','...',getdate())".
                    SqlDefault = SqlDefault & ") values " & SqlValue & ")"
                    VelroLor.Data.DbHelper.ExecuteNonQuery(SqlDefault)

                End If
            End If
            ' After any delete or save, the TemplateData cache is rebuilt from the whole table so
            ' later cache reads see the change.
            VelroLor.Comm.YTGlobal.DataToXml("Select D_ID,D_TID,D_CategoryID,D_CategoryPID,D_PageName,D_Default,D_Type From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "TemplateData]", "TemplateData", "TemplateDataList")
            ' A client-side redirect reloads the page as a GET request, so the form is rebuilt
            ' from the new file and row. The Default parameter is not carried over.
            Response.Write("<script>location='Admin_ComStyleEdit.aspx?ID=" & TID & "&P=" & ThisPageName & "';</script>")
            Exit Sub
        End If

        ' Stays -1 when there is no static file or no matching row.
        thisDefault = -1 '缓存就显示为-1
        ' Field values come from the static file, not from D_Text; an empty file shows both dates
        ' as "暂无" and skips the database query.
        Dim oldText As String = VelroLor.Comm.YTGlobal.ReadFile("Resource/ComStyle/" & ThisFolder & "/" & ThisPageName & ".html")
        If oldText = "" Then
            dataUpDate = "暂无"
            htmlUpDate = "暂无"
        Else
            '开始赋值
            Dt = VelroLor.Data.DbHelper.ExecuteDataset("Select D_HtmlUpDate,D_DataUpDate,D_Default From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Where D_Type=1 And D_TID=" & TID & " And D_PageName='" & ThisPageName & "'").Tables(0)
            If Dt.Rows.Count > 0 Then
                htmlUpDate = Dt.Rows(0)("D_HtmlUpDate").ToString
                dataUpDate = Dt.Rows(0)("D_DataUpDate").ToString
                thisDefault = Dt.Rows(0)("D_Default")
            End If
            Dt.Dispose()
            Dt = Nothing
        End If

        ' Pads the file text with extra ∮ so ShowText has at least as many entries as titles. With
        ' 4 titles, Space(4)&"∮∮∮" becomes 7 ∮; an empty file then splits into 8 empty values, and
        ' "a∮b∮c∮d" splits into 11 values, with the saved fields at indexes 0 to 3.
        Dim ShowText() As String = Split(oldText & Replace(Space(UBound(Split(ThisTitle, "∮")) + 1) & "∮∮∮", " ", "∮"), "∮")

        For i = 0 To UBound(ShowText)
            ' Encoding lets saved markup show literally inside textarea bodies and input value
            ' attributes.
            ShowText(i) = Server.HtmlEncode(ShowText(i))
        Next

        Response.Write("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & Chr(13))
        Response.Write("<html xmlns=""http://www.w3.org/1999/xhtml"">" & Chr(13))
        Response.Write("<head>" & Chr(13))
        Response.Write("<meta http-equiv=""Content-Type"" content=""text/html; charset=gb2312"" />" & Chr(13))
        Response.Write("<script language=""javascript"" src=""../js/jquery.js""></script>" & Chr(13))
        Response.Write("<script language=""javascript"" src=""../js/CreateSelect.js""></script>" & Chr(13))
        Response.Write("<LINK rel=""stylesheet"" type=""text/css"" href=""Css/style.css""> " & Chr(13))
        Response.Write("</head>" & Chr(13))
        Response.Write("<body>" & Chr(13))

        Response.Write("	<table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"" class=""M_B8"">" & Chr(13))
        Response.Write("	  <tr>" & Chr(13))
        Response.Write("		<td height=""31"" background=""Images/Li_1.gif"" class=""Li_Top"">" & Chr(13))
        Response.Write("		当前位置：首页 &gt; <a href=""Admin_ComStyle.aspx"">商铺风格</a>" & Chr(13))
        Response.Write("		&gt; <a href=""Admin_ComStyle.aspx?id=" & TID & """>" & ThisName & "</a>" & Chr(13))
        Response.Write("		&gt; 编 辑 (<font color=red>" & ThisPageTitle & "</font>) 模 板</td>" & Chr(13))
        Response.Write("	  </tr>" & Chr(13))
        Response.Write("	</table>" & Chr(13))
        Response.Write("	<form name=""form1"" method=""post"">" & Chr(13))
        Response.Write("		<table width=""99%"" border=""0"" align=""center"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#BCCFE6"">" & Chr(13))

        Dim ShowTitle() As String = Split(ThisTitle, "∮")
        ' The extra ∮ makes the remark array one entry longer than the title array.
        Dim ShowTitleRemark() As String = Split(ThisTitleRemark & "∮", "∮")

        If IsArray(ShowTitle) = True Then
            ' Each input is named Template_i, matching the save loop's key filter. "返回字段" gets a
            ' wide text box, "默认返回记录数" a narrow one, and every other label a resizable textarea
            ' with its remark.
            For i = 0 To Val(UBound(ShowTitle))
                If ShowTitle(i) = "返回字段" Then
                    Response.Write("<tr><td class=""Li_LB1"">返回字段：</td><td class=""Li_LB2""><input name=""Template_" & i & """  id=""Template_" & i & """ type=""text"" size=""60"" value=""" & ShowText(i) & """ /></td><td valign=""top"" class=""Li_LB2"">用" & Chr(-24144) & "," & Chr(-24143) & "分割</td></tr>")
                ElseIf ShowTitle(i) = "默认返回记录数" Then
                    Response.Write("<tr><td class=""Li_LB1"">默认返回记录数：</td><td class=""Li_LB2""><input name=""Template_" & i & """  id=""Template_" & i & """ type=""text"" size=""6"" value=""" & ShowText(i) & """ /></td><td valign=""top"" class=""Li_LB2""></td></tr>")
                Else
                    Response.Write("<tr><td width=""150"" class=""Li_LB1"">" & ShowTitle(i) & "：</td><td class=""Li_LB2""><textarea name=""Template_" & i & """ rows=""5"" id=""Template_" & i & """>" & ShowText(i) & "</textarea><img src=""../images/minus.gif"" style=""cursor:pointer"" onclick=""Minus(this);""/><img src=""../images/plus.gif"" style=""cursor:pointer"" onclick=""Plus(this);""/></td><td valign=""top"" class=""Li_LB2"" width=""300"">" & ShowTitleRemark(i) & "</td></tr>")
                End If
            Next
        End If

        ShowText = Nothing
        ShowTitle = Nothing
        ShowTitleRemark = Nothing

        Response.Write("		 <tr>" & Chr(13))
        Response.Write("		   <td class=""Li_LB1"">更新类型：</td>" & Chr(13))
        ' Cache (0) is preselected, so a plain submit rewrites only the static file.
        Response.Write("		   <td class=""Li_LB2""><input name=""UP"" type=""radio"" value=""0"" checked=""checked"" />" & Chr(13))
        Response.Write("		     缓存" & Chr(13))
        Response.Write("	           <input type=""radio"" name=""UP"" value=""1"" />" & Chr(13))
        Response.Write("	           数据库" & Chr(13))
        Response.Write("	           <input type=""radio"" name=""UP"" value=""2"" />" & Chr(13))
        Response.Write("           还原</td>" & Chr(13))
        Response.Write("		   <td class=""Li_LB2"">缓存更新时间：" & htmlUpDate & "<br />" & Chr(13))
        Response.Write("		     数据库更新时间：" & dataUpDate & "</td>" & Chr(13))
        Response.Write("		 </tr>" & Chr(13))

        Response.Write("		 <tr>" & Chr(13))
        Response.Write("		   <td colspan=""3"" align=""center"" class=""Li_LB4"">" & Chr(13))
        Response.Write("	  	   <input name=""Submit"" type=""submit"" class=""Ok_Input"" value=""提交"">" & Chr(13))
        Response.Write("		   </td>" & Chr(13))
        Response.Write("		 </tr>" & Chr(13))
        Response.Write("		</table>" & Chr(13))
        Response.Write("	</form>" & Chr(13))

        '我们设置了一种textarea自动填满父网页的特效
        Response.Write("	<script language=""javascript"">" & Chr(13))
        Response.Write("	<!--//" & Chr(13))
        Response.Write("		$(function(){" & Chr(13))
        Response.Write("			$.each($('textarea'), function(i, n){" & Chr(13))
        ' Each textarea is stretched to its cell's height less 6px when the cell is taller, and to
        ' the cell's width less 50px, leaving room for the buttons.
        Response.Write("				if($(n).parent().height()>$(n).height()+6){$(n).height($(n).parent().height()-6);}" & Chr(13))
        Response.Write("				$(n).width($(n).parent().width()-50);" & Chr(13))
        Response.Write("			}); " & Chr(13))
        Response.Write("		});" & Chr(13))
        ' Minus shrinks the textarea by 200px only while it is taller than 200px; Plus always
        ' grows it by 200px.
        Response.Write("		function Minus(T){if($(T).prevAll('textarea').height()>200)$(T).prevAll('textarea').height($(T).prevAll('textarea').height()-200);}" & Chr(13))
        Response.Write("		function Plus(T){$(T).prevAll('textarea').height($(T).prevAll('textarea').height()+200);}" & Chr(13))
        Response.Write("	//-->" & Chr(13))
        Response.Write("	</script>" & Chr(13))

        Response.Write("</body>" & Chr(13))
        Response.Write("</html>" & Chr(13))
    End Sub

End Class
