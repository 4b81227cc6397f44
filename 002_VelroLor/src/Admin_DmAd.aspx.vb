Imports System.Data.SqlClient
Imports System.Xml
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class Admin_DmAd
    Inherits System.Web.UI.Page
    Dim CID As Integer
    Dim CPID As Integer
    Dim CRootID As Integer
    Dim CName As String
    Dim CPath As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CName = ""
        CPath = ""
        Call YTGlobal.GetCID(CID, CPath, CPID, CName, CRootID)
        Call Admin.CheckLogin(CID, CPath)
        ' Any one of the codes 18, 19 or 20 is checked here to open the page at all; each action
        ' below checks its own single code again (18 for add, 20 for delete, 19 for save), and the
        ' rendering at the end hides the matching controls.
        If Not Admin.CheckPermissions("18|19|20") Then Response.Write("您无权管理代码广告！") : Response.End()
        ' CommandID is the ad slot being filtered; 0 means all slots. The upper bound is taken
        ' from index 26 of the cached webset list, and any value outside 1 to that bound falls
        ' back to 0.
        Dim CommandID As Short = CShort(YTGlobal.Strint(Request.QueryString("A_Ads")))
        If CommandID >= 1 AndAlso CommandID <= YTGlobal.Strint(YTGlobal.GetCache("webset")(26)) Then
        Else
            CommandID = 0
        End If
        Dim Act As String = LCase(YTGlobal.ReplaceTitle(Request.QueryString("act")))
        ' Each action writes only its own script response and then ends the request, so the list
        ' page below is built only when act is empty. An unknown act value ends the request with
        ' an empty body.
        If Act <> "" Then
            Select Case Act
                Case "add"
                    If Not Admin.CheckPermissions("18") Then Response.Write("您无权添加代码广告！") : Response.End()
                    Call Add()
                Case "del"
                    If Not Admin.CheckPermissions("20") Then Response.Write("您无权删除代码广告！") : Response.End()
                    Call Del()
                Case "save"
                    If Not Admin.CheckPermissions("19") Then Response.Write("您无权编辑代码广告！") : Response.End()
                    Call Save()
            End Select
            Response.End()
        End If
        ' DmAdSize and IndexDmAdSize come from the t_dmadsize attribute of a type-0 template. The
        ' inner-page template and the index template are resolved separately, because a city can
        ' set one without the other.
        Dim Tmdoc As XmlDocument = YTGlobal.LoadCacheList("template")
        Dim CityDoc As XmlDocument = YTGlobal.LoadCacheList("City")
        Dim TmNode As XmlNode
        Dim CityNode As XmlNode
        Dim DmAdSize As String = ""
        Dim IndexDmAdSize As String = ""
        If CID > 0 Then
            Dim PathArr As String() = Split(CPath, ",")
            ' Walks the city path from the deepest entry up to index 2; for a path that splits
            ' into six parts, i runs 4, 3, 2. The `= ""` guards keep the first template found, so
            ' the nearest city with a nonzero template wins over its ancestors.
            For i As Integer = UBound(PathArr) - 1 To 2 Step -1
                ' Each path element is assumed to match a city node in the cached City list,
                ' because its attributes are read without a null check.
                CityNode = CityDoc.DocumentElement.SelectSingleNode("city[@c_id='" & PathArr(i) & "']")
                If YTGlobal.Strint(CityNode.Attributes("c_template").Value) > 0 And DmAdSize = "" Then
                    DmAdSize = Tmdoc.DocumentElement.SelectSingleNode("template[@t_id='" & CityNode.Attributes("c_template").Value & "' and @t_type='0']").Attributes("t_dmadsize").Value
                End If
                If YTGlobal.Strint(CityNode.Attributes("c_indextemplate").Value) > 0 And IndexDmAdSize = "" Then
                    IndexDmAdSize = Tmdoc.DocumentElement.SelectSingleNode("template[@t_id='" & CityNode.Attributes("c_indextemplate").Value & "' and @t_type='0']").Attributes("t_dmadsize").Value
                End If
                CityNode = Nothing
            Next
            PathArr = Nothing
        End If
        ' Any size still unresolved after the walk, or every size when CID is 0, falls back to the
        ' template marked t_default='1'.
        If DmAdSize = "" Or IndexDmAdSize = "" Then
            TmNode = Tmdoc.DocumentElement.SelectSingleNode("template[@t_default='1' and @t_type='0']")
            If DmAdSize = "" Then DmAdSize = TmNode.Attributes("t_dmadsize").Value
            If IndexDmAdSize = "" Then IndexDmAdSize = TmNode.Attributes("t_dmadsize").Value
            TmNode = Nothing
        End If
        Tmdoc = Nothing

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
        Response.Write("		function Show(ID){" & vbCr)
        Response.Write("			var Str;" & vbCr)
        Response.Write("			if(ID!=0)" & vbCr)
        Response.Write("			{" & vbCr)
        Response.Write("				$(""#titleBar > span"").eq(0).text(""编辑代码广告"");" & vbCr)
        Response.Write("				$(""#A_ID_0"").val(ID);" & vbCr)
        Response.Write("				$(""#A_Ads_0"").val([$(""#A_Ads_""+ID).val()]);" & vbCr)
        Response.Write("				$(""#A_Text_0"").val($(""#A_Text_""+ID).val());" & vbCr)
        Response.Write("				$(""#A_Description_0"").val($(""#A_Description_""+ID).val());" & vbCr)
        Response.Write("				$(""#A_StopDate_0"").val($(""#A_StopDate_""+ID).val());" & vbCr)
        ' Edit mode copies one row's hidden slot value and its current text, description and date
        ' into the popup form. It then points the form at the save action for the current city.
        Response.Write("				$(""#YTForm"").attr(""action"",""?act=save&cid=" & CID & """);" & vbCr)
        Response.Write("			}else{" & vbCr)
        Response.Write("				$(""#titleBar > span"").eq(0).text(""添加代码广告"");" & vbCr)
        ' Add mode preselects the slot currently being filtered. When CommandID is 0 no option has
        ' value 0, so no slot is preselected.
        Response.Write("				$(""#A_Ads_0"").val([""" & CommandID & """]);" & vbCr)
        Response.Write("				$(""#A_Text_0"").val("""");" & vbCr)
        Response.Write("				$(""#A_StopDate_0"").val("""");" & vbCr)
        Response.Write("				$(""#A_Description_0"").val('');" & vbCr)
        Response.Write("				$(""#YTForm"").attr(""action"",""?act=add&cid=" & CID & """);" & vbCr)
        Response.Write("			}" & vbCr)
        Response.Write("			ShowWindow();" & vbCr)
        Response.Write("		}" & vbCr)
        Response.Write("		function CheckForm()" & vbCr)
        Response.Write("		{" & vbCr)
        Response.Write("			if($('#A_Text_0').val()==""""){alert(""请填写代码！"");return false;}" & vbCr)
        Response.Write("			if($('#A_StopDate_0').val()==""""){alert(""请填写到期时间！"");return false;}" & vbCr)
        Response.Write("			return true;" & vbCr)
        Response.Write("		}" & vbCr)
        ' Save(0) looks at every row checkbox, while Save(ID) looks at one row. A row is submitted
        ' only if its trimmed text, date or description differs from the original, which is held
        ' in the hidden O_Text textarea or the ovalue attributes. An empty text aborts the whole
        ' batch.
        Response.Write("		 function Save(ID)" & vbCr)
        Response.Write("		 {" & vbCr)
        Response.Write("			var A_IDs=ID==0?$(':checkbox[name=""A_ID""]'):$('#A_ID_'+ID);" & vbCr)
        Response.Write("		    var T,S,D;" & vbCr)
        Response.Write("			$('#BatchSubmit').empty();" & vbCr)
        Response.Write("			for(var i=0;i<A_IDs.length;i++)" & vbCr)
        Response.Write("			{" & vbCr)
        Response.Write("				T = $.trim($('#A_Text_'+A_IDs[i].value).val());" & vbCr)
        Response.Write("				$('#A_Text_'+A_IDs[i].value).val(T);" & vbCr)
        Response.Write("				if(T==''){alert('请填写代码！');return;}" & vbCr)
        Response.Write("			    S = $('#A_StopDate_'+A_IDs[i].value).val();" & vbCr)
        Response.Write("			    D = $('#A_Description_'+A_IDs[i].value).val();" & vbCr)
        Response.Write("				if(T!=$('#O_Text_'+A_IDs[i].value).val() || S!=$('#A_StopDate_'+A_IDs[i].value).attr('ovalue') || D!=$('#A_Description_'+A_IDs[i].value).attr('ovalue'))" & vbCr)
        Response.Write("				{" & vbCr)
        Response.Write("					A_IDs[i].checked=true;" & vbCr)
        ' The changed row is cloned into the hidden BatchSubmit form. The current values are then
        ' written onto the clone's fields, so the posted copy carries the edits rather than the
        ' rendered markup.
        Response.Write("					$('#From_'+A_IDs[i].value).clone().prependTo(""#BatchSubmit"");" & vbCr)
        Response.Write("				    $('#A_Text_'+A_IDs[i].value,'#BatchSubmit').val(T);" & vbCr)
        Response.Write("				    $('#A_StopDate_'+A_IDs[i].value,'#BatchSubmit').val(S);" & vbCr)
        Response.Write("				    $('#A_Description_'+A_IDs[i].value,'#BatchSubmit').val(D);" & vbCr)
        Response.Write("				}" & vbCr)
        Response.Write("			}" & vbCr)
        ' An empty BatchSubmit means no row differed from its original, so nothing is posted.
        Response.Write("			if($('#BatchSubmit').html()==''){alert('数据没有改动过，无需保存！');return;}" & vbCr)
        ' The cloned checkboxes are ticked so each row's A_ID is posted, which keeps the A_ID list
        ' aligned with the other posted fields that the server-side Save reads by position.
        Response.Write("		    $('input[name=""A_ID""]','#BatchSubmit').attr('checked',true);" & vbCr)
        Response.Write("			$('#BatchSubmit').submit();" & vbCr)
        Response.Write("		 }" & vbCr)
        Response.Write("		 var Alls=true;" & vbCr)
        ' Alls flips after each call, so successive clicks alternately select and clear every row
        ' checkbox.
        Response.Write("		 function All(){$('input[name=""A_ID""]').attr('checked',Alls);Alls=!Alls;}" & vbCr)
        Response.Write("		 function Del(ID)" & vbCr)
        Response.Write("		 {" & vbCr)
        Response.Write("			var Url='?CID=" & CID & "&A_Ads=" & CommandID & "&Act=del&';" & vbCr)
        Response.Write("			var A_IDs;" & vbCr)
        Response.Write("			if(ID>0)" & vbCr)
        Response.Write("			{" & vbCr)
        Response.Write("				Url +='A_ID='+ID;" & vbCr)
        Response.Write("			}else{" & vbCr)
        ' serialize yields for example "A_ID=3&A_ID=8". Replacing "&A_ID=" with commas gives
        ' "A_ID=3,8", which is appended to the URL and split on commas by the server-side Del.
        ' With nothing checked serialize returns an empty string and the delete is refused.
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
        Response.Write("		   <form action=""?Act=add"" method=""post"" id=""YTForm"" onSubmit=""return CheckForm();"">" & vbCr)
        Response.Write("		   <input name=""A_ID"" type=""hidden"" id=""A_ID_0"" value="""" />" & vbCr)
        Response.Write("		   	<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#D6DFF7"">" & vbCr)
        Response.Write("			 <tr>" & vbCr)
        Response.Write("			  <td class=""Li_LB1"">广告位：</td>" & vbCr)
        Response.Write("			  <td class=""Li_LB2"">" & vbCr)
        Response.Write("			  	<select name=""A_Ads"" id=""A_Ads_0"">" & vbCr)
        Response.Write("				")
        Dim i1 As Integer
        ' One option per slot, from 1 to the same bound used to validate CommandID, Add and Save.
        For i1 = 1 To YTGlobal.Strint(YTGlobal.GetCache("webset")(26))
            Response.Write("<option value=""" & i1 & """>" & i1 & "</option>")
        Next
        Response.Write("				</select>" & vbCr)
        Response.Write("			   </td>" & vbCr)
        Response.Write("			 </tr>" & vbCr)
        Response.Write("			 <tr>" & vbCr)
        Response.Write("			  <td class=""Li_LB1"">代码：</td>" & vbCr)
        Response.Write("			  <td class=""Li_LB2""><textarea name=""A_Text"" cols=""40"" rows=""5"" id=""A_Text_0""></textarea></td>" & vbCr)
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
        ' BatchSubmit is filled only by the Save script with cloned rows. Its action carries the
        ' current CID, which the server-side Save uses in every update.
        Response.Write("	<form id=""BatchSubmit"" name=""BatchSubmit"" method=""post"" action=""?act=save&cid=" & CID & """ style=""display:none""></form>" & vbCr)
        Response.Write("	<table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"" class=""M_B8"">" & vbCr)
        Response.Write("	  <tr>" & vbCr)
        Response.Write("		<td height=""31"" background=""Images/Li_1.gif"" class=""Li_Top"">" & vbCr)
        Response.Write("		当前位置：首页 " & vbCr)
        Response.Write("		&gt; 广告管理 &gt; 代码广告 " & vbCr)
        If CID > 0 Then
            Dim PathArr As String() = Split(CPath, ",")
            ' Same path indices as the size lookup, but in root-to-leaf order, so the breadcrumb
            ' reads from the top city down to the current one.
            For i As Integer = 2 To UBound(PathArr) - 1
                Response.Write("&gt; <a href=""?CID=" & PathArr(i) & """>" & _
                    CityDoc.DocumentElement.SelectSingleNode("city[@c_id='" & PathArr(i) & "']").Attributes("c_name").Value _
                    & "</a> ")
            Next
            PathArr = Nothing
        End If
        CityDoc = Nothing
        Response.Write("		</td>" & vbCr)
        Response.Write("	  </tr>" & vbCr)
        Response.Write("	</table>" & vbCr)
        Response.Write("	<div class=""Li_Lm"">" & vbCr)
        Response.Write("		<ul>" & vbCr)
        Response.Write("			<li permissions=""add""><a href=""javascript:void(0);"" onClick=""Show(0)"">添加</a></li>" & vbCr)
        Response.Write("			<li permissions=""edit""><a href=""javascript:void(0);"" onClick=""Save(0);return false;"">保存</a></li>" & vbCr)
        Response.Write("			<li permissions=""del""><a href=""javascript:void(0);"" onClick=""Del(0);return false;"">删除</a></li>" & vbCr)
        Response.Write("			<li>选择分站：" & vbCr)
        Response.Write("			<span id=""CityList"">" & vbCr)
        Response.Write("			<input name=""CityID"" type=""hidden"" id=""CityID"" value=""" & CID & """ />" & vbCr) '由JS创建
        Response.Write("			</span>" & vbCr)
        Response.Write("			广告位" & vbCr)
        Response.Write("			<select name=""A_Ads"" id=""A_Ads"">" & vbCr)
        Response.Write("			<option value=""0"">所有广告</option>" & vbCr)
        Response.Write("			")
        For i1 = 1 To YTGlobal.Strint(YTGlobal.GetCache("webset")(26))
            Response.Write("<option value=""" & i1 & """" + If(CommandID = i1, " selected ", "") + ">" & i1 & "</option>")
        Next
        Response.Write("			</select>" & vbCr)
        Response.Write("			<input type=""button"" value=""确定"" onClick=""location='?CID='+$('#CityID').val()+'&A_Ads='+$('#A_Ads').val();""/>" & vbCr)
        Response.Write("		  </li>" & vbCr)
        Response.Write("			<li>" & vbCr)
        ' Each size string holds one entry per slot separated by "‖", each entry being width and
        ' height separated by "|". CommandID indexes the entry, and entry 0 is shown when all
        ' slots are listed. For example, "a‖300|250" with slot 1 prints 300×250; a string with
        ' fewer entries than the slot number would fail here.
        Dim DmAdSizeArr() As String = Split(DmAdSize, "‖")
        DmAdSizeArr = Split(DmAdSizeArr(CommandID), "|")
        Dim IndexDmAdSizeArr() As String = Split(IndexDmAdSize, "‖")
        IndexDmAdSizeArr = Split(IndexDmAdSizeArr(CommandID), "|")
        Response.Write("				此广告位首页尺寸要求：" & IndexDmAdSizeArr(0) & "×" & IndexDmAdSizeArr(1) & _
            "				其它要要求：" & DmAdSizeArr(0) & "×" & DmAdSizeArr(1) & _
            "				" & vbCr)
        DmAdSizeArr = Nothing
        IndexDmAdSizeArr = Nothing
        Response.Write("			</li>" & vbCr)
        Response.Write("			<div class=""clr""></div>" & vbCr)
        Response.Write("		</ul>" & vbCr)
        Response.Write("		<div class=""clr""></div>" & vbCr)
        Response.Write("	</div>" & vbCr)
        Response.Write("	<table width=""99%"" border=""0"" align=""center"" cellpadding=""0"" cellspacing=""1"" bgcolor=""#BCCFE6"">" & vbCr)
        Response.Write("	  <tr class=""Li_LB3"">" & vbCr)
        Response.Write("		<td width=""40"" permissions=""editdel""><a href=""javascript:void(0);"" onClick=""All();"">全选</a></td>" & vbCr)
        Response.Write("		<td width=""50"">广告位</td>" & vbCr)
        Response.Write("		<td>代码</td>" & vbCr)
        Response.Write("		<td width=""100"">描述</td>" & vbCr)
        Response.Write("		<td width=""100"">到期时间</td>" & vbCr)
        Response.Write("		<td width=""120"" permissions=""editdel"" id=""operating"">操作</td>" & vbCr)
        Response.Write("	  </tr>" & vbCr)
        ' Rows with A_Type=2 are the only ones this page lists, adds, updates or deletes in the
        ' shared Ad table, and only for the current city.
        Dim Sql As String = "Select A_ID,A_Text,A_CityID,A_Ads,A_StopDate,A_Description From [" & ConfigurationManager.AppSettings("TablePrefix") & "Ad] Where A_Type=2 And A_CityID=" & CID
        ' A single slot is ordered by stop date then id, while the all-slots view groups by slot
        ' first.
        If CommandID > 0 Then
            Sql += " And A_Ads=" & CInt(CommandID) & " Order By A_StopDate,A_ID"
        Else
            Sql += " Order By A_Ads,A_StopDate,A_ID"
        End If
        Dim dr As SqlDataReader = CType(DbHelper.ExecuteReader(CommandType.Text, Sql), SqlDataReader)
        If dr.HasRows Then
            Do While dr.Read()
                ' The row id From_<A_ID> is what the Save script clones. The A_ID checkbox, the
                ' hidden A_Ads input and the A_Text, A_Description and A_StopDate fields inside it
                ' are what the server-side Save reads back.
                Response.Write("	  <tr class=""Li_LB4"" id=""From_" & dr("A_ID") & """ onMouseOut=""this.style.background='#FFFFFF';"" onMouseOver=""this.style.background='#F4F7FA';"">" & vbCr)
                Response.Write("		<td>" & vbCr)
                Response.Write("		<input name=""A_ID"" type=""checkbox"" id=""A_ID_" & dr("A_ID") & """ value=""" & dr("A_ID") & """ />" & vbCr)
                Response.Write("		<input name=""A_Ads"" id=""A_Ads_" & dr("A_ID") & """ type=""hidden"" value=""" & dr("A_Ads") & """ />" & vbCr)
                Response.Write("		</td>" & vbCr)
                Response.Write("		<td>" & dr("A_Ads") & "</td>" & vbCr)
                Response.Write("		<td style=""padding:4px 0;"">" & vbCr)
                Response.Write("			<textarea name=""A_Text"" cols=""60"" rows=""5"" id=""A_Text_" & dr("A_ID") & """>" & _
                    Server.HtmlEncode(dr("A_Text").ToString()) & "</textarea>" & vbCr)
                ' The hidden O_Text copy holds the text as loaded, so the Save script can tell
                ' whether the visible textarea was edited.
                Response.Write("			<textarea name=""O_Text"" cols=""60"" rows=""5"" id=""O_Text_" & dr("A_ID") & """ style=""display:none"">" & _
                    Server.HtmlEncode(dr("A_Text").ToString()) & "</textarea>" & _
                    "		</td>" & vbCr)
                Response.Write("		<td><input name=""A_Description"" id=""A_Description_" & dr("A_ID") & """ type=""text"" value=""" & dr("A_Description").ToString() & """ ovalue=""" & dr("A_Description").ToString() & """ /></td>" & vbCr)
                ' The date is rendered as yyyy-MM-dd in both value and ovalue. The Save script
                ' compares these as strings, so a picked date counts as a change only if its text
                ' differs.
                Response.Write("		<td><input name=""A_StopDate"" id=""A_StopDate_" & dr("A_ID") & """ value=""" & Format(dr("A_StopDate"), "yyyy-MM-dd") & """ ovalue=""" & Format(dr("A_StopDate"), "yyyy-MM-dd") & """ type=""text"" size=""10"" maxlength=""10"" onClick=""setday(this);"" readonly /></td>" & vbCr)
                Response.Write("		<td permissions=""editdel""><a href=""javascript:void(0);"" onClick=""Save(" & dr("A_ID") & ");return false;"" permissions=""edit"">保存</a> " & vbCr)
                Response.Write("			<a href=""javascript:void(0);"" onClick=""Del(" & dr("A_ID") & ");return false;"" permissions=""del"">删除</a> " & vbCr)
                Response.Write("		<a href=""javascript:void(0);"" onClick=""Show(" & dr("A_ID") & ");"" permissions=""edit"">编辑</a></td>" & vbCr)
                Response.Write("	  </tr>" & vbCr)
            Loop
        Else
            ' The colspan of this placeholder is reduced by the permission script below when the
            ' select and operation columns are removed.
            Response.Write("<tr class=""Li_LB4""><td colspan=""8"" id=""no"">暂无</td></tr>")
        End If
        dr.Close()
        Response.Write("	</table>" & vbCr)
        Response.Write("	<br />" & vbCr)
        Response.Write("<script language=""javascript"">" & vbCr)
        Response.Write("<!--//" & vbCr)
        Response.Write("$(function(){" & vbCr)
        Response.Write("	CreateSelect(""CityList"",""CityID""," & CID & ",0,""选择分站"","""",""../ajax/City"");" & vbCr)
        ' Controls are removed on the client according to the same codes the actions check. The
        ' operation column narrows by 30 pixels for each removed link set.
        If Not Admin.CheckPermissions("18") Then Response.Write("$('*[permissions=""add""]').remove();")
        If Not Admin.CheckPermissions("19") Then Response.Write("$('*[permissions=""edit""]').remove();$('#operating').width($('#operating').width()-30);")
        If Not Admin.CheckPermissions("20") Then Response.Write("$('*[permissions=""del""]').remove();$('#operating').width($('#operating').width()-30);")
        ' The two per-row columns are dropped when the 19|20 check fails, so the placeholder's
        ' colspan shrinks by 2 to match.
        If Not Admin.CheckPermissions("19|20") Then Response.Write("$('*[permissions=""editdel""]').remove();" & _
            "$('#no').attr('colspan',$('#no').attr('colspan')-2);")
        Response.Write("	HideSelect();" & vbCr)
        Response.Write("	});" & vbCr)
        Response.Write("	var Timer=0;" & vbCr)
        Response.Write("	function HideSelect()" & vbCr)
        Response.Write("	{" & vbCr)
        ' L is the admin's own city path length minus the two leading elements. HideSelect strips
        ' the unselected options from the first L city selects, which keeps those levels fixed to
        ' the admin's path. L of 0 leaves every select free.
        Response.Write("		var L = " & UBound(Split(CStr(Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath")), ",")) - 2 & ";" & vbCr)
        Response.Write("		if(L==0)return;" & vbCr)
        Response.Write("		if($(""#CityList > select"").length>0)" & vbCr)
        Response.Write("		{" & vbCr)
        Response.Write("			$(""#CityList > select:lt(""+L+"") > option"").not("":selected"").remove();clearTimeout(Timer);" & vbCr)
        Response.Write("			return;" & vbCr)
        Response.Write("		}" & vbCr)
        ' If CreateSelect has not yet built the selects, one retry is scheduled 500 ms later; once
        ' Timer is nonzero no further retry is queued.
        Response.Write("		if(Timer==0) Timer = setTimeout(""HideSelect()"",500);" & vbCr)
        Response.Write("	}" & vbCr)
        Response.Write("//-->" & vbCr)
        Response.Write("</script>" & vbCr)
        Response.Write("</body>" & vbCr)
        Response.Write("</html>" & vbCr)
    End Sub
    ''' <summary>
    ''' Inserts one code ad for the current city and the current city path from the popup form. The
    ''' slot must be within the configured range, the text must be non-empty and the stop date must
    ''' be a date. A second ad with the same city, slot and stop date is refused.
    ''' </summary>
    Sub Add()
        Dim A_Description As String = YTGlobal.ReplaceTitle(Request.Form("A_Description"))
        Dim A_Ads As Integer = YTGlobal.Strint(Request.Form("A_Ads"))
        Dim A_StopDate As String
        ' After AdminReplace the six brace pairs are split with a space, so the stored text
        ' contains none of them; for example "{@a@}" becomes "{ @a@ }".
        Dim A_Text As String = Replace(YTGlobal.AdminReplace(Request.Form("A_Text")), "{$", "{ $")
        A_Text = Replace(A_Text, "{@", "{ @")
        A_Text = Replace(A_Text, "{#", "{ #")
        A_Text = Replace(A_Text, "#}", "# }")
        A_Text = Replace(A_Text, "@}", "@ }")
        A_Text = Replace(A_Text, "$}", "$ }")
        A_StopDate = Request.Form("A_StopDate")

        If A_Text <> "" AndAlso A_Ads >= 1 AndAlso A_Ads <= YTGlobal.Strint(YTGlobal.GetCache("webset")(26)) AndAlso IsDate(A_StopDate) Then
        Else
            Response.Write("<script>alert('非法提交');history.go(-1);</script>") : Exit Sub
        End If
        Dim SqlStr As String = "Select A_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Ad] Where A_Cityid=" & CID & " And A_StopDate='" & A_StopDate & "' And A_Type=2 And A_Ads=" & A_Ads
        ' Convert.ToInt32 turns a Nothing scalar into 0, so only an existing matching A_ID above 0
        ' blocks the insert.
        If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, SqlStr)) > 0 Then
            Response.Write("<script>alert('到期时间重复!');history.go(-1);</script>") : Exit Sub
        End If
        SqlStr = "Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "Ad] (A_CityID,A_CityPath,A_Text,A_StopDate,A_Type,A_Ads,A_Description) values (" & CID & ",'" & CPath _
            & "','" & A_Text & "','" & A_StopDate & "',2," & A_Ads & ",'" & A_Description & "')"
        DbHelper.ExecuteNonQuery(SqlStr)
        Ad.ClearCache()
        ' Returns to the referring list URL, encoded for use inside the script string literal.
        Response.Write("<script>alert('添加成功!');location='" & HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>")
    End Sub

    ''' <summary>
    ''' Updates every row posted by the BatchSubmit form or by the popup. Each field is read by
    ''' position from its GetValues array, so the n-th A_ID pairs with the n-th text, slot, date and
    ''' description. For example, posted A_ID "5,9" gives two passes, using index 0 and then index
    ''' 1.
    ''' </summary>
    Sub Save()
        Dim i As Double
        ' The pass count comes from splitting the comma-joined A_ID value, so a missing A_ID field
        ' throws here before any update runs.
        For i = 1 To Val(Split(Request.Form("A_ID").ToString, ",").Length)
            Dim A_Description As String = YTGlobal.ReplaceTitle(Request.Form.GetValues("A_Description")(i - 1))
            Dim A_ID As Integer = YTGlobal.Strint(Request.Form.GetValues("A_ID")(i - 1))
            Dim A_Ads As Integer = YTGlobal.Strint(Request.Form.GetValues("A_Ads")(i - 1))
            Dim A_Text As String = Replace(YTGlobal.AdminReplace(Request.Form.GetValues("A_Text")(i - 1)), "{$", "{ $")
            A_Text = Replace(A_Text, "{@", "{ @")
            A_Text = Replace(A_Text, "{#", "{ #")
            A_Text = Replace(A_Text, "#}", "# }")
            A_Text = Replace(A_Text, "@}", "@ }")
            A_Text = Replace(A_Text, "$}", "$ }")
            Dim A_StopDate As String = Request.Form.GetValues("A_StopDate")(i - 1)
            ' A failing row stops the loop. Rows already updated in earlier passes stay saved, so
            ' Ad.ClearCache is called on this exit path as well as after a full pass.
            If A_Text <> "" AndAlso A_Ads >= 1 AndAlso A_Ads <= YTGlobal.Strint(YTGlobal.GetCache("webset")(26)) AndAlso IsDate(A_StopDate) Then
            Else
                Response.Write("<script>alert('非法提交');history.go(-1);</script>") : Ad.ClearCache() : Exit Sub
            End If
            ' The duplicate check excludes the row itself through A_ID<> so that keeping a row's
            ' own date is allowed. Another row in the same city and slot with that date is
            ' refused.
            Dim SqlStr As String = "Select A_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Ad] Where A_Cityid=" & CID & " And A_StopDate='" & A_StopDate & "' And A_ID<>" & A_ID & " And A_Type=2 And A_Ads=" & A_Ads
            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, SqlStr)) > 0 Then
                Response.Write("<script>alert('到期时间重复!');history.go(-1);</script>") : Ad.ClearCache() : Exit Sub
            End If
            ' The update also requires the current CID and A_Type=2, so an id belonging to another
            ' city or type matches no row.
            SqlStr = "UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Ad] Set A_Ads=" & A_Ads & ",A_Text='" & A_Text & "',A_StopDate='" & A_StopDate & "',A_Description='" & A_Description & "' Where A_Cityid=" & CID & " And A_Type=2 And A_ID=" & A_ID
            DbHelper.ExecuteNonQuery(SqlStr)
        Next
        Ad.ClearCache()
        Response.Write("<script>alert('编辑成功!');location='" & HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>")
    End Sub

    Sub Del()
        ' The A_ID query value is a comma list such as "3,8". Each element is converted with
        ' Strint, and a single element that converts to 0 rejects the whole request before
        ' anything is deleted.
        Dim Id As String() = Split(Request.QueryString("A_ID"), ",")
        Dim IdList As String = ""
        For i As Integer = 0 To UBound(Id)
            If YTGlobal.Strint(Id(i)) = 0 Then
                Id = Nothing
                Response.Write("<script>alert('非法提交');history.go(-1);</script>") : Exit Sub
            End If
            If IdList <> "" Then IdList &= ","
            IdList &= YTGlobal.Strint(Id(i))
        Next
        ' Only rows of the current city with A_Type=2 are deleted, even if the id list names other
        ' rows.
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Ad] Where A_Type=2 And A_CityID=" & CID & " And A_ID in (" & IdList & ")")
        Ad.ClearCache()
        ' Returns to the list for the same city and slot filter rather than to the referrer.
        Response.Write("<script>alert('删除成功!');location='Admin_DmAd.aspx?CID=" & CID & "&A_Ads=" & YTGlobal.Strint(Request.QueryString("A_Ads")) & "';</script>")
    End Sub

End Class
