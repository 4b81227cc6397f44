Imports System.Configuration.ConfigurationManager
Imports System.Data.SqlClient
Imports VelroLor.Comm
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Comm.Admin
Imports VelroLor.Data
Imports System.Xml

''' <summary>
''' Serves the administration page for text ads, which are rows of the Ad table with A_Type=1,
''' scoped to the city held in CID. Requested without an act parameter, the page writes a full HTML
''' listing with inline scripts. With act set to add, save or del, it runs the matching method,
''' which writes an alert script, and then ends the response.
''' </summary>
Public Class Admin_WzAd
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Filled by reference in GetCID at the start of Page_Load. Add, Save and Del run only after
    ''' that, so they can use CID and CPath to tie every insert, update and delete to the current
    ''' city.
    ''' </summary>
    Dim CID, CPID, CRootID As Integer
    Dim CPath As String = "", CName As String = ""
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' GetCID must run before CheckLogin because CheckLogin receives the CID and CPath values
        ' that GetCID has just filled in.
        GetCID(CID, CPath, CPID, CName, CRootID)
        Admin.CheckLogin(CID, CPath)

        ' The page-level gate receives all three codes together. Each action below then checks
        ' again for its own single code: 15 for add, 16 for save and 17 for delete.
        If Not CheckPermissions("15|16|17") Then
            Response.Write("您无权管理文字广告！")
            Response.End()
        End If

        ' The slot filter from the query string is kept only if it lies between 1 and the slot
        ' count read from the webset cache. Otherwise it becomes 0, which the listing treats as
        ' "all slots". For example, with 5 slots, A_Ads=7 gives 0 and A_Ads=3 stays 3.
        Dim A_Ads As Short = Strint(Request.QueryString("A_Ads"))
        If A_Ads >= 1 AndAlso A_Ads <= Strint(GetCache("webset")(25)) Then
        Else
            A_Ads = 0
        End If

        Dim CInfoRS As SqlDataReader
        Dim Sql As String

        ' The act value is lowercased, so "Del" sent by the client script's "Act=del" link and
        ' "save" from the form actions both match the lowercase cases below.
        Dim Act As String = LCase(ReplaceTitle(Request.QueryString("act")))
        If Act <> "" Then
            Select Case Act
                Case "add"
                    If Not CheckPermissions("15") Then
                        Response.Write("您无权添加文字广告！")
                        Response.End()
                    End If
                    Add()
                Case "del"
                    If Not CheckPermissions("17") Then
                        Response.Write("您无权删除文字广告！")
                        Response.End()
                    End If
                    Del()
                Case "save"
                    If Not CheckPermissions("16") Then
                        Response.Write("您无权编辑文字广告！")
                        Response.End()
                    End If
                    Save()
            End Select
            ' Ends the response after any action so the listing HTML is not appended to the alert
            ' script. An act value that matches no case gives an empty page.
            Response.End()
        Else
            Response.Write("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCr)
            Response.Write("<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCr)
            Response.Write("<head>" & vbCr)
            Response.Write("<meta http-equiv=""Content-Type"" content=""text/html; charset=gb2312"" />" & vbCr)
            Response.Write("<script language=""javascript"" src=""../js/jquery.js""></script>" & vbCr)
            Response.Write("<script type=""text/javascript"" src=""../js/CreateSelect.js""></script>" & vbCr)
            Response.Write("<script type=""text/javascript"" src=""../js/Date.js""></script>" & vbCr)
            Response.Write("<script language=""javascript"" src=""../js/AlertWindow.js""></script>" & vbCr)
            Response.Write("<LINK rel=""stylesheet"" type=""text/css"" href=""Css/style.css""> " & vbCr)

            Response.Write("</head>" & vbCr)

            Response.Write("<body>" & vbCr)

            Response.Write("	<script type=""text/javascript"">" & vbCr)
            Response.Write("	 <!--//" & vbCr)
            Response.Write("		var Timer;" & vbCr)
            ' Show(ID) reuses one popup form for both operations. A non-zero ID copies that row's
            ' inputs into the popup fields ending in _0 and points the form at act=save. ID 0
            ' clears the fields, preselects the current slot filter and points the form at
            ' act=add.
            Response.Write("		function Show(ID){" & vbCr)
            Response.Write("			var Str;" & vbCr)
            Response.Write("			if(ID!=0)" & vbCr)
            Response.Write("			{" & vbCr)
            Response.Write("				$(""#titleBar > span"").eq(0).text(""修改文字广告"");" & vbCr)
            ' The popup's hidden A_ID field carries the row ID, so a save posted from the popup
            ' sends one value per field. Save on the server then reads index 0 of each field.
            Response.Write("				$(""#A_ID_0"").val(ID);" & vbCr)
            Response.Write("				$(""#A_Text_0"").val($(""#A_Text_""+ID).val());" & vbCr)
            Response.Write("				$(""#A_Ads_0"").val($(""#A_Ads_""+ID).val());" & vbCr)
            Response.Write("				$(""#A_Url_0"").val($(""#A_Url_""+ID).val());" & vbCr)
            Response.Write("				$(""#A_Description_0"").val($(""#A_Description_""+ID).val());" & vbCr)
            Response.Write("				$(""#A_StopDate_0"").val($(""#A_StopDate_""+ID).val());" & vbCr)
            Response.Write("				$(""#YTForm"").attr(""action"",""?act=save&cid=" & CID & """);" & vbCr)
            Response.Write("			}else{" & vbCr)
            Response.Write("				$(""#titleBar > span"").eq(0).text(""添加文字广告"");" & vbCr)
            Response.Write("				$(""#A_Ads_0"").val([""" & A_Ads & """]);" & vbCr)
            Response.Write("				$(""#A_Text_0"").val("""");" & vbCr)
            Response.Write("				$(""#A_Url_0"").val("""");" & vbCr)
            Response.Write("				$(""#A_StopDate_0"").val("""");" & vbCr)
            Response.Write("				$(""#A_Description_0"").val('');" & vbCr)
            Response.Write("				$(""#YTForm"").attr(""action"",""?act=add&cid=" & CID & """);" & vbCr)
            Response.Write("			}" & vbCr)
            Response.Write("			ShowWindow();" & vbCr)
            Response.Write("		}" & vbCr)
            ' Client-side check that stops the popup from posting without text, link or expiry
            ' date. The server checks these fields again in Add and Save.
            Response.Write("		function CheckForm()" & vbCr)
            Response.Write("		{" & vbCr)
            Response.Write("			if($('#A_Text_0').val()==""""){alert(""请填写文字！"");return false;}" & vbCr)
            Response.Write("			if($('#A_Url_0').val()==""""){alert(""请填写链接！"");return false;}" & vbCr)
            Response.Write("			if($('#A_StopDate_0').val()==""""){alert(""请填写到期时间！"");return false;}" & vbCr)
            Response.Write("			return true;" & vbCr)
            Response.Write("		}" & vbCr)
            Response.Write("		" & vbCr)
            ' Save(ID) collects edited rows. ID 0 scans every row checkbox; any other value scans
            ' only that row. Text and URL are trimmed back into their inputs, and then all four
            ' editable values are compared with the ovalue attributes written at render time.
            Response.Write("		 function Save(ID)" & vbCr)
            Response.Write("		 {" & vbCr)
            Response.Write("			var A_IDs=ID==0?$(':checkbox[name=""A_ID""]'):$('#A_ID_'+ID);" & vbCr)
            Response.Write("			var A_Url,T,U,S,D;" & vbCr)
            Response.Write("			$('#BatchSubmit').empty();" & vbCr)
            Response.Write("			for(var i=0;i<A_IDs.length;i++)" & vbCr)
            Response.Write("			{" & vbCr)
            Response.Write("				T = $.trim($('#A_Text_'+A_IDs[i].value).val());" & vbCr)
            Response.Write("				$('#A_Text_'+A_IDs[i].value).val(T);" & vbCr)
            Response.Write("				if(T==''){alert('请填写文字！');return;}" & vbCr)
            Response.Write("				U = $.trim($('#A_Url_'+A_IDs[i].value).val());" & vbCr)
            Response.Write("				$('#A_Url_'+A_IDs[i].value).val(U);" & vbCr)
            Response.Write("				if(U==''){alert('请填写链接！');return;}" & vbCr)
            Response.Write("				S = $('#A_StopDate_'+A_IDs[i].value).val();" & vbCr)
            Response.Write("				D = $('#A_Description_'+A_IDs[i].value).val();" & vbCr)
            ' Only rows where at least one value differs from its original are cloned into the
            ' hidden BatchSubmit form. Each clone carries all of that row's inputs in the same
            ' order, so the server can match the Nth A_ID with the Nth text, URL, date and
            ' description.
            Response.Write("				if(U!=$('#A_Url_'+A_IDs[i].value).attr('ovalue') || T!=$('#A_Text_'+A_IDs[i].value).attr('ovalue') || S!=$('#A_StopDate_'+A_IDs[i].value).attr('ovalue') || D!=$('#A_Description_'+A_IDs[i].value).attr('ovalue'))" & vbCr)
            Response.Write("				{" & vbCr)
            Response.Write("					A_IDs[i].checked=true;" & vbCr)
            Response.Write("					$('#From_'+A_IDs[i].value).clone().prependTo(""#BatchSubmit"");" & vbCr)
            ' The current values are written into the cloned inputs. The cloned inputs are the
            ' ones that get submitted, so they must hold what the user typed.
            Response.Write("				    $('#A_Url_'+A_IDs[i].value,'#BatchSubmit').val(U);" & vbCr)
            Response.Write("				    $('#A_Text_'+A_IDs[i].value,'#BatchSubmit').val(T);" & vbCr)
            Response.Write("				    $('#A_StopDate_'+A_IDs[i].value,'#BatchSubmit').val(S);" & vbCr)
            Response.Write("				    $('#A_Description_'+A_IDs[i].value,'#BatchSubmit').val(D);" & vbCr)
            Response.Write("				}" & vbCr)
            Response.Write("			}" & vbCr)
            ' If no row changed, the batch form is empty and nothing is posted.
            Response.Write("			if($('#BatchSubmit').html()==''){alert('数据没有改动过，无需保存！');return;}" & vbCr)
            ' Checkboxes in the clones are forced on because an unchecked checkbox is not posted.
            ' A missing A_ID would shift the server's index pairing between A_ID and the other
            ' fields.
            Response.Write("		    $('input[name=""A_ID""]','#BatchSubmit').attr('checked',true);" & vbCr)
            Response.Write("			$('#BatchSubmit').submit();" & vbCr)
            Response.Write("		 }" & vbCr)
            Response.Write("		 var Alls=true;" & vbCr)
            ' Toggles every row checkbox; Alls flips after each call, so clicks alternate between
            ' select-all and clear-all.
            Response.Write("		 function All(){$('input[name=""A_ID""]').attr('checked',Alls);Alls=!Alls;}" & vbCr)
            ' Del(ID) navigates to the del action. A positive ID deletes one row. Otherwise the
            ' checked boxes are serialized and joined with commas. For example, "A_ID=3&A_ID=5"
            ' becomes "A_ID=3,5", which Del on the server splits again.
            Response.Write("		 function Del(ID)" & vbCr)
            Response.Write("		 {" & vbCr)
            Response.Write("			var Url='?CID=" & CID & "&A_Ads=" & A_Ads & "&Act=del&';" & vbCr)
            Response.Write("			var A_IDs;" & vbCr)
            Response.Write("			if(ID>0)" & vbCr)
            Response.Write("			{" & vbCr)
            Response.Write("				Url +='A_ID='+ID;" & vbCr)
            Response.Write("			}else{" & vbCr)
            Response.Write("				A_IDs = $(""input[name='A_ID']"").serialize().replace(/&A_ID=/g,',');" & vbCr)
            Response.Write("				if(A_IDs==''){alert('请选择您要删除的广告！');return;}" & vbCr)
            Response.Write("				Url +=A_IDs;" & vbCr)
            Response.Write("			}" & vbCr)
            Response.Write("			window.location.href=Url;" & vbCr)
            Response.Write("		 }" & vbCr)
            Response.Write("	 //-->" & vbCr)
            Response.Write("	</script>" & vbCr)
            Response.Write("	<div id=""messWindow""></div>" & vbCr)
            Response.Write("	<div id=""promptWindow"" align=""center"">" & vbCr)
            Response.Write("		<div id=""titleBar""><span>添加广告</span><span onClick=""HideWindow()"" style=""float:right; margin-right:10px"">×</span></div>" & vbCr)
            Response.Write("		<div id=""mainContent"">" & vbCr)
            ' This form's action is replaced by Show before the form is displayed, so the default
            ' here is only a fallback.
            Response.Write("		   <form action=""?Act=add"" method=""post"" id=""YTForm"" onSubmit=""return CheckForm();"">" & vbCr)
            Response.Write("		   <input name=""A_ID"" type=""hidden"" id=""A_ID_0"" value="""" />" & vbCr)
            Response.Write("		   	<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#D6DFF7"">" & vbCr)
            Response.Write("			 <tr>" & vbCr)
            Response.Write("			  <td class=""Li_LB1"">广告位：</td>" & vbCr)
            Response.Write("			  <td class=""Li_LB2"">" & vbCr)
            Response.Write("			  	<select name=""A_Ads"" id=""A_Ads_0"">" & vbCr)
            Response.Write("				")
            ' Builds one slot option for each number from 1 to the configured slot count. Show
            ' preselects one of these by value.
            For i As Double = 1 To Val(Strint(GetCache("webset")(25)))
                Response.Write("<option value=""" & i & """>" & i & "</option>")
            Next
            Response.Write("				</select>" & vbCr)
            Response.Write("			   </td>" & vbCr)
            Response.Write("			 </tr>" & vbCr)
            Response.Write("			 <tr>" & vbCr)
            Response.Write("			  <td class=""Li_LB1"">文字：</td>" & vbCr)
            Response.Write("			  <td class=""Li_LB2""><input type=""text"" name=""A_Text"" id=""A_Text_0"" /></td>" & vbCr)
            Response.Write("			 </tr>" & vbCr)
            Response.Write("			 <tr>" & vbCr)
            Response.Write("			  <td class=""Li_LB1"">链接：</td>" & vbCr)
            Response.Write("			  <td class=""Li_LB2""><input name=""A_Url"" type=""text"" id=""A_Url_0"" size=""30"" maxlength=""250""/></td>" & vbCr)
            Response.Write("			 </tr>" & vbCr)
            Response.Write("			 <tr>" & vbCr)
            Response.Write("			  <td class=""Li_LB1"">描述：</td>" & vbCr)
            Response.Write("			  <td class=""Li_LB2""><input name=""A_Description"" type=""text"" id=""A_Description_0"" size=""30"" maxlength=""250""/></td>" & vbCr)
            Response.Write("			 </tr>" & vbCr)
            Response.Write("			 <tr>" & vbCr)
            Response.Write("			  <td class=""Li_LB1"">到期时间：</td>" & vbCr)
            Response.Write("			  <td class=""Li_LB2""><input name=""A_StopDate"" type=""text"" id=""A_StopDate_0"" size=""10"" maxlength=""10"" onClick=""setday(this);"" readonly /></td>" & vbCr)
            Response.Write("			 </tr>" & vbCr)
            Response.Write("			 <tr>" & vbCr)
            Response.Write("			   <td colspan=""2"" align=""center"" class=""Li_LB4"">" & vbCr)
            Response.Write("				 <input name=""submit2"" type=""submit"" value=""确定"" class=""Ok_Input"" />" & vbCr)
            Response.Write("				 <input name="""" type=""button"" onClick=""HideWindow()"" value=""取消"" class=""Ok_Input"" />" & vbCr)
            Response.Write("			   </td>" & vbCr)
            Response.Write("			  </tr>" & vbCr)
            Response.Write("			</table>" & vbCr)
            Response.Write("	      </form>" & vbCr)
            Response.Write("		</div>" & vbCr)
            Response.Write("	</div>" & vbCr)

            ' Hidden target for the client-side Save. Changed rows are cloned into it and posted
            ' to act=save for the current city.
            Response.Write("	<form id=""BatchSubmit"" name=""BatchSubmit"" method=""post"" action=""?act=save&cid=" & CID & """ style=""display:none""></form>" & vbCr)
            Response.Write("	<table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"" class=""M_B8"">" & vbCr)
            Response.Write("	  <tr>" & vbCr)
            Response.Write("		<td height=""31"" background=""Images/Li_1.gif"" class=""Li_Top"">" & vbCr)
            Response.Write("		当前位置：首页 " & vbCr)
            Response.Write("		&gt; 广告管理 &gt; 文字广告 " & vbCr)
            ' Writes a breadcrumb link for each city in CPath, taking each name from the cached
            ' City XML. The first two split entries and the last one are skipped. For example, a
            ' path of ",0,3,17," splits into five parts and links cities 3 and 17.
            If CID > 0 Then
                Dim xmlDoc As XmlDocument
                xmlDoc = LoadCacheList("City")

                Dim Path() As String = Split(CPath, ",")
                For i As Integer = 2 To UBound(Path) - 1
                    Response.Write("&gt; <a href=""?CID=" & Path(i) & """>" & xmlDoc.DocumentElement.SelectSingleNode("city[@c_id='" & Path(i) & "']").Attributes("c_name").Value & "</a> ")
                Next
                Path = Nothing
                xmlDoc = Nothing
            End If
            Response.Write("		</td>" & vbCr)
            Response.Write("	  </tr>" & vbCr)
            Response.Write("	</table>" & vbCr)
            Response.Write("	<div class=""Li_Lm"">" & vbCr)
            Response.Write("		<ul>" & vbCr)
            ' The permissions attributes on these and later elements let the closing script remove
            ' controls the user may not use.
            Response.Write("			<li permissions=""add""><a href=""javascript:void(0);"" onClick=""Show(0)"">添加</a></li>" & vbCr)
            Response.Write("			<li permissions=""edit""><a href=""javascript:void(0);"" onClick=""Save(0);return false;"">保存</a></li>" & vbCr)
            Response.Write("			<li permissions=""del""><a href=""javascript:void(0);"" onClick=""Del(0);return false;"">删除</a></li>" & vbCr)
            Response.Write("			<li>选择分站：" & vbCr)
            Response.Write("			<span id=""CityList"">" & vbCr)
            Response.Write("			<input name=""CityID"" type=""hidden"" id=""CityID"" value=""" & CID & """ />" & vbCr)
            Response.Write("			</span>" & vbCr)
            Response.Write("			广告位" & vbCr)
            Response.Write("			<select name=""A_Ads"" id=""A_Ads"">" & vbCr)
            Response.Write("			<option value=""0"">所有广告</option>" & vbCr)
            ' Same slot range as the popup, plus the "all ads" option 0. The slot that survived
            ' the range check in Page_Load is marked selected.
            For i As Integer = 1 To Strint(GetCache("webset")(25))
                Response.Write("<option value=""" & i & """")
                If A_Ads = i Then Response.Write(" selected ")
                Response.Write(">" & i & "</option>")
            Next
            Response.Write("			</select>" & vbCr)
            ' Reloads the page with the chosen city and slot filter instead of posting a form.
            Response.Write("			<input type=""button"" value=""确定"" onClick=""location='?CID='+$('#CityID').val()+'&A_Ads='+$('#A_Ads').val();""/>" & vbCr)
            Response.Write("		  </li>" & vbCr)
            Response.Write("			<div class=""clr""></div>" & vbCr)
            Response.Write("		</ul>" & vbCr)
            Response.Write("		<div class=""clr""></div>" & vbCr)
            Response.Write("	</div>" & vbCr)

            Response.Write("	<table width=""99%"" border=""0"" align=""center"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#BCCFE6"">" & vbCr)

            Response.Write("	  <tr class=""Li_LB3"">" & vbCr)
            Response.Write("		<td width=""40"" permissions=""editdel""><a href=""javascript:void(0);"" onClick=""All();"">全选</a></td>" & vbCr)
            Response.Write("		<td width=""50"">广告位</td>" & vbCr)
            Response.Write("		<td>文字</td>" & vbCr)
            Response.Write("		<td width=""300"">链接</td>" & vbCr)
            Response.Write("		<td width=""200"">描述</td>" & vbCr)
            Response.Write("		<td width=""100"">到期时间</td>" & vbCr)
            Response.Write("		<td width=""120"" permissions=""editdel"" id=""operating"">操作</td>" & vbCr)
            Response.Write("	  </tr>" & vbCr)

            'QuerString为空按照编号排序
            Sql = "Select A_ID,A_Text,A_Url,A_CityID,A_StopDate,A_Ads,A_Description From [" & AppSettings("TablePrefix") & "Ad] Where A_Type=1 And A_CityID=" & CID
            If A_Ads > 0 Then
                Sql += " And A_Ads=" & A_Ads & " Order By A_StopDate,A_ID"
            Else
                Sql += " Order By A_Ads,A_StopDate,A_ID"
            End If
            CInfoRS = DbHelper.ExecuteReader(CommandType.Text, Sql)

            If CInfoRS.HasRows Then
                Do While CInfoRS.Read()
                    ' Every input id ends in the row's A_ID. The client functions Show, Save and
                    ' Del build these ids to find a row's fields, and the row id From_ names the
                    ' element that Save clones.
                    Response.Write("	  <tr class=""Li_LB4"" id=""From_" & CInfoRS("A_ID") & """ onMouseOut=""this.style.background='#FFFFFF';"" onMouseOver=""this.style.background='#F4F7FA';"">" & vbCr)
                    Response.Write("		<td permissions=""editdel"">" & vbCr)
                    Response.Write("		<input name=""A_ID"" type=""checkbox"" id=""A_ID_" & CInfoRS("A_ID") & """ value=""" & CInfoRS("A_ID") & """ />" & vbCr)
                    ' Hidden CID and A_Ads inputs travel with a cloned row, so a batch save posts
                    ' the slot unchanged for each row.
                    Response.Write("		<input name=""CID"" id=""CID_" & CInfoRS("A_ID") & """ type=""hidden"" value=""" & CInfoRS("A_CityID") & """ />" & vbCr)
                    Response.Write("		<input name=""A_Ads"" id=""A_Ads_" & CInfoRS("A_ID") & """ type=""hidden"" value=""" & CInfoRS("A_Ads") & """ />" & vbCr)
                    Response.Write("		</td>" & vbCr)
                    Response.Write("		<td>" & CInfoRS("A_Ads") & "</td>" & vbCr)
                    ' ovalue holds the value as loaded. The client-side Save compares against it
                    ' to decide whether the row changed.
                    Response.Write("		<td style=""padding:4px 0;""><input name=""A_Text"" type=""text"" id=""A_Text_" & CInfoRS("A_ID") & """ value=""" & CInfoRS("A_Text").ToString() & """ ovalue=""" & CInfoRS("A_Text").ToString() & """></td>" & vbCr)
                    Response.Write("		<td><input name=""A_Url"" type=""text"" id=""A_Url_" & CInfoRS("A_ID") & """ value=""" & CInfoRS("A_Url").ToString() & """ ovalue=""" & CInfoRS("A_Url").ToString() & """ size=""40"" maxlength=""250""></td>" & vbCr)
                    Response.Write("		<td><input name=""A_Description"" id=""A_Description_" & CInfoRS("A_ID") & """ type=""text"" value=""" & CInfoRS("A_Description").ToString() & """ ovalue=""" & CInfoRS("A_Description").ToString() & """ /></td>" & vbCr)
                    ' The date is formatted as yyyy-MM-dd to fit the 10-character field and so the
                    ' original and edited strings compare equal when untouched.
                    Response.Write("		<td><input name=""A_StopDate"" id=""A_StopDate_" & CInfoRS("A_ID") & """ value=""" & Format(CInfoRS("A_StopDate"), "yyyy-MM-dd") & """ ovalue=""" & Format(CInfoRS("A_StopDate"), "yyyy-MM-dd") & """ type=""text"" size=""10"" maxlength=""10"" onClick=""setday(this);"" readonly /></td>" & vbCr)
                    Response.Write("		<td permissions=""editdel""><a href=""javascript:void(0);"" onClick=""Save(" & CInfoRS("A_ID") & ");return false;"" permissions=""edit"">保存</a> " & vbCr)
                    Response.Write("			<a href=""javascript:void(0);"" onClick=""Del(" & CInfoRS("A_ID") & ");return false;"" permissions=""del"">删除</a> " & vbCr)
                    Response.Write("		<a href=""javascript:void(0);"" onClick=""Show(" & CInfoRS("A_ID") & ");"" permissions=""edit"">修改</a></td>" & vbCr)

                    Response.Write("	  </tr>" & vbCr)
                Loop
            Else
                ' Shown when the filter returns no rows. The id no lets the permission script
                ' below narrow its colspan.
                Response.Write("<tr class=""Li_LB4""><td colspan=""8"" id=""no"">暂无</td></tr>")
            End If
            CInfoRS.Close()
            Response.Write("	</table><br />" & vbCr)
            Response.Write("<script language=""javascript"">" & vbCr)
            Response.Write("<!--//" & vbCr)
            Response.Write("$(function(){" & vbCr)
            ' Builds the city selector inside CityList from the ajax/City source, starting from
            ' the current CID.
            Response.Write("	CreateSelect(""CityList"",""CityID""," & CID & ",0,""选择分站"","""",""../ajax/City"");" & vbCr)
            Response.Write("	")
            ' Removes the client controls the user lacks rights for. Each removed link type
            ' shrinks the operation column by 30 pixels. Without edit or delete rights, the
            ' checkbox and operation columns go too, and the empty-row colspan drops by 2.
            If Not CheckPermissions("15") Then Response.Write("$('*[permissions=""add""]').remove();")
            If Not CheckPermissions("16") Then Response.Write("$('*[permissions=""edit""]').remove();$('#operating').width($('#operating').width()-30);")
            If Not CheckPermissions("17") Then Response.Write("$('*[permissions=""del""]').remove();$('#operating').width($('#operating').width()-30);")
            If Not CheckPermissions("16|17") Then
                Response.Write("$('*[permissions=""editdel""]').remove();")
                Response.Write("$('#no').attr('colspan',$('#no').attr('colspan')-2);")
            End If
            Response.Write("	HideSelect();" & vbCr)
            Response.Write("	});" & vbCr)
            Response.Write("	var Timer=0;" & vbCr)
            Response.Write("	function HideSelect()" & vbCr)
            Response.Write("	{" & vbCr)
            ' L is the number of comma-separated entries in the session's admin city path minus 3,
            ' since UBound is one less than the count. For example, ",0,3," gives UBound 3 and L
            ' 1. HideSelect strips the unselected options from the first L city selects so the
            ' selector cannot leave that branch. It returns at once when L is 0.
            Response.Write("		var L = " & UBound(Split(Session(AppSettings("CacheName") & "Admin_CityPath"), ",")) - 2 & ";" & vbCr)
            Response.Write("		if(L==0)return;" & vbCr)
            Response.Write("		if($(""#CityList > select"").length>0)" & vbCr)
            Response.Write("		{" & vbCr)
            Response.Write("			$(""#CityList > select:lt(""+L+"") > option"").not("":selected"").remove();clearTimeout(Timer);" & vbCr)
            Response.Write("			return;" & vbCr)
            Response.Write("		}" & vbCr)
            ' If the selects from CreateSelect are not there yet, one retry is scheduled after 500
            ' ms. This only happens while Timer is still 0.
            Response.Write("		if(Timer==0) Timer = setTimeout(""HideSelect()"",500);" & vbCr)
            Response.Write("	}" & vbCr)
            Response.Write("//-->" & vbCr)
            Response.Write("</script>" & vbCr)
            Response.Write("</body>" & vbCr)
            Response.Write("</html>" & vbCr)

        End If
    End Sub

    ''' <summary>
    ''' Inserts one text ad for the current city from the popup form. The request must pass
    ''' non-empty text and URL, a slot within the configured range and a parseable date, or the
    ''' browser is sent back.
    ''' </summary>
    Sub Add()
        Dim A_Text, A_Url, A_StopDate, A_Description As String
        Dim A_Ads As Integer
        A_Description = ReplaceTitle(Request.Form("A_Description"))
        A_Ads = Strint(Request.Form("A_Ads"))
        A_Text = ReplaceTitle(Request.Form("A_Text"))
        A_Url = ReplaceTitle(Request.Form("A_Url"))
        A_StopDate = Request.Form("A_StopDate")
        If A_Text = "" OrElse A_Url = "" OrElse Not (A_Ads >= 1 AndAlso A_Ads <= Strint(GetCache("webset")(25)) AndAlso IsDate(A_StopDate)) Then
            Response.Write("<script>alert('非法提交');history.go(-1);</script>")
        Else
            ' Rejects a second ad in the same city and slot with the same expiry date. A returned
            ' A_ID above 0 means such a row already exists.
            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select A_ID From [" & AppSettings("TablePrefix") & "Ad] Where A_Cityid=" & CID & " And A_StopDate='" & A_StopDate & "' And A_Type=1 And A_Ads=" & A_Ads)) > 0 Then
                Response.Write("<script>alert('到期时间重复!');history.go(-1);</script>")
            Else
                ' The new row stores CPath along with CID. After inserting, the browser is sent
                ' back to the referring page, JavaScript-encoded for the inline script. The ad
                ' cache is then cleared so the new ad is reflected.
                DbHelper.ExecuteNonQuery("Insert Into [" & AppSettings("TablePrefix") & "Ad] (A_CityID,A_CityPath,A_Text,A_Url,A_StopDate,A_Type,A_Ads,A_Description) values (" & CID & ",'" & CPath & "','" & A_Text & "','" & A_Url & "','" & A_StopDate & "',1," & A_Ads & ",'" & A_Description & "')")
                Response.Write("<script>alert('添加成功!');location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>")
                Ad.ClearCache()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates one or more ads in a single post. The posted fields must arrive as parallel value
    ''' lists in the same row order, which the client-side Save and the popup both produce.
    ''' </summary>
    Sub Save()
        Dim A_ID, A_Ads As Integer
        Dim A_Text, A_Url, A_StopDate, A_Description As String
        ' The loop count comes from the comma-joined A_ID values. For example, "4,9" gives two
        ' passes, which read index 0 and then index 1 of every field's GetValues array.
        For i As Double = 1 To Val(Split(Request.Form("A_ID").ToString(), ",").Length)
            A_Description = ReplaceTitle(Request.Form.GetValues("A_Description")(i - 1))
            A_ID = Strint(Request.Form.GetValues("A_ID")(i - 1))
            A_Ads = Strint(Request.Form.GetValues("A_Ads")(i - 1))
            A_Text = ReplaceTitle(Request.Form.GetValues("A_Text")(i - 1))
            A_Url = ReplaceTitle(Request.Form.GetValues("A_Url")(i - 1))
            A_StopDate = Request.Form.GetValues("A_StopDate")(i - 1)
            ' Stops at the first invalid row. Rows before it have already been updated, so the
            ' cache is cleared here as well before going back.
            If A_Text = "" OrElse A_Url = "" OrElse Not (A_Ads >= 1 AndAlso A_Ads <= Strint(GetCache("webset")(25)) AndAlso IsDate(A_StopDate)) Then
                Response.Write("<script>alert('非法提交');history.go(-1);</script>")
                Ad.ClearCache()
                Exit Sub
            Else
                ' Same duplicate-date rule as Add, but the row's own A_ID is excluded so it can
                ' keep its own date.
                If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select A_ID From [" & AppSettings("TablePrefix") & "Ad] Where A_Cityid=" & CID & " And A_StopDate='" & A_StopDate & "' And A_ID<>" & A_ID & " And A_Type=1 And A_Ads=" & A_Ads)) > 0 Then
                    Response.Write("<script>alert('到期时间重复!');history.go(-1);</script>")
                    Ad.ClearCache()
                    Exit Sub
                Else
                    ' The update also matches CID and A_Type=1, so an ID belonging to another city
                    ' or ad type changes nothing.
                    DbHelper.ExecuteNonQuery("UpDate [" & AppSettings("TablePrefix") & "Ad] Set A_Ads=" & A_Ads & ",A_Text='" & A_Text & "',A_Url='" & A_Url & "',A_StopDate='" & A_StopDate & "',A_Description='" & A_Description & "' Where A_CityID=" & CID & " And A_Type=1 And A_ID=" & A_ID)
                End If
            End If
        Next
        Response.Write("<script>alert('修改成功!');location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>")
        Ad.ClearCache()
    End Sub

    ''' <summary>
    ''' Deletes the comma-separated IDs in the A_ID query value. Every entry must convert to a
    ''' non-zero integer, or nothing is deleted. For example, "3,5" passes, while "3,x" or an empty
    ''' value is rejected.
    ''' </summary>
    Sub Del()
        Dim ID() As String = Split(Request.QueryString("A_ID"), ",")
        For i As Integer = 0 To UBound(ID)
            If Strint(ID(i)) = 0 Then
                ID = Nothing
                Response.Write("<script>alert('非法提交');history.go(-1);</script>")
                Exit Sub
            End If
            ' Each entry is replaced by its integer form before Join builds the IN list.
            ID(i) = CStr(Strint(ID(i)))
        Next

        ' Deletion is limited to text ads of the current city. The cache is cleared and the
        ' browser returns to the listing with the same city and slot filter.
        DbHelper.ExecuteNonQuery("Delete From [" & AppSettings("TablePrefix") & "Ad] Where A_Type=1 And A_CityID=" & CID & " And A_ID in (" & Join(ID, ",") & ")")
        Ad.ClearCache()
        Response.Write("<script>alert('删除成功!');location='Admin_WzAd.aspx?CID=" & CID & "&A_Ads=" & Strint(Request.QueryString("A_Ads")) & "';</script>")
    End Sub

End Class
