Imports System.Xml
Imports System.Web
Imports VelroLor.Data
Imports VelroLor.Comm
Imports System.Text.RegularExpressions
Imports System.Configuration
''' <summary>
''' Admin page for one Info row: Page_Load loads the row, then either renders the edit template or,
''' when act is "save", hands the same DataTable to Save, which writes the posted fields back in one
''' UPDATE.
''' </summary>
Public Class Admin_InfoEdit
	Inherits System.Web.UI.Page
	''' <summary>
	''' This cached category list is used only to turn the IDs in I_CategoryPath into display names.
	''' </summary>
	Dim XMLDoc As XmlDocument = YTGlobal.LoadCacheList("Category")
	Dim ThisID As Integer
	''' <summary>
	''' Page_Load fills these fields for output. InfoDataStr holds one JavaScript assignment per
	''' column of the loaded row.
	''' </summary>
	Public CategoryName As String, I_Title As String, Body As String, InfoDataStr As String, Op_0 As String, Op_1 As String, Op_2 As String, Op_3 As String
	Dim CID As Integer
	Dim CPath As String = ""
	Dim CPID As Integer
	Dim CName As String = ""
	Dim CRootID As Integer
	Dim TID As Integer
	Dim TPath As String = ""
	Dim TPID As Integer
	Dim TName As String = ""
	Dim TRootID As Integer
	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Dim Dt As DataTable, Ai As Integer, SqlStr As String, Arr() As String, TempPath As String, MyTemp As Template, i As Integer
		Admin.CheckLogin()
		If Admin.CheckPermissions("28") = False Then
			Response.Write("您无权编辑偏息！")
			Response.End()
		End If
		Ai = 0
		' An ID of 0 ends the response with nothing written.
		ThisID = YTGlobal.Strint(Request.QueryString("ID"))
		If ThisID = 0 Then
			Response.End()
		End If
		SqlStr = "Select *From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_ID=" & ThisID
		' When the session has a city ID above 0, only rows whose I_CityPath starts with the
		' session city path are found. A row outside that path gets the same "参数错误" reply as a
		' missing row.
		If YTGlobal.Strint(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")) > 0 Then
			SqlStr &= " And I_CityPath Like '" & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%'"
		End If
		Dt = DbHelper.ExecuteDataset(SqlStr).Tables(0)
		If Dt.Rows.Count = 0 Then
			Dt.Clear()
			Response.Write("参数错误！")
			Response.End()
		End If
		' Save runs before category, city and template work, and uses only the row already loaded
		' in Dt.
		If YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower = "save" Then
			Save(Dt)
			Exit Sub
		End If
		TID = YTGlobal.Strint(Dt.Rows(0)("I_CategoryID"))
		YTGlobal.CheckTID(TID, TPath, TPID, TName, TRootID)
		CID = YTGlobal.Strint(Dt.Rows(0)("I_CityID"))
		YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)
		I_Title = Dt.Rows(0)("I_Title")
		'分类路径
		TempPath = ""
		If Dt.Rows(0)("I_CategoryID") > 0 Then
			' The loop skips indexes 0 and 1 and the last element. For example, ",0,3,7," splits
			' to "", "0", "3", "7", "" and only 3 and 7 are looked up. Each ID must exist as a
			' t_id in the cached list.
			Arr = Split(Dt.Rows(0)("I_CategoryPath"), ",")
			For i = 2 To UBound(Arr) - 1
				TempPath &= " - "
				TempPath &= XMLDoc.DocumentElement.SelectSingleNode("category[@t_id=" & Arr(i) & "]").Attributes("t_name").Value
			Next
			Erase Arr
		End If
		' Mid from position 3 drops the leading " -" of the first separator.
		CategoryName = Mid(TempPath, 3)
		MyTemp = New Template
		MyTemp.CID = CID
		MyTemp.CPath = CPath
		MyTemp.CPID = CPID
		MyTemp.CName = CName
		MyTemp.CRootID = CRootID
		MyTemp.TID = TID
		MyTemp.TPath = TPath
		MyTemp.TPID = TPID
		MyTemp.TName = TName
		MyTemp.TRootID = TRootID
		Body = MyTemp.LoadTemplate("admin_infoedit")
		If Body = "" Then
			Dt.Clear()
			MyTemp = Nothing
			Response.Write("模板文件丢失！")
			Exit Sub
		End If
		' I_Optional must hold at least four comma-separated flags, or the indexing below throws.
		Arr = Split(Dt.Rows(0)("I_Optional").ToString, ",")
		Op_0 = Arr(0)
		Op_1 = Arr(1)
		Op_2 = Arr(2)
		Op_3 = Arr(3)
		Erase Arr
		' The template is split on ∮: part 0 is the page and parts 1 to 3 are blocks placed into
		' the {@html(n)@} placeholders, so it needs at least four parts.
		Arr = Split(Body, "∮")
		If Op_1 = "1" Then
			Arr(0) = Arr(0).Replace("{@html(1)@}", Arr(1))
		Else
			Arr(0) = Arr(0).Replace("{@html(1)@}", "")
		End If
		If Op_2 = "1" Then
			Arr(0) = Arr(0).Replace("{@html(2)@}", Arr(2))
		Else
			Arr(0) = Arr(0).Replace("{@html(2)@}", "")
		End If
		' Block 3 appears only when Op_0 is not "1" and Op_3 is not "0". For example, flags
		' "0,1,1,1" include it and "1,1,1,1" drop it.
		If Op_0 = "1" OrElse Op_3 = "0" Then
			Arr(0) = Arr(0).Replace("{@html(3)@}", "")
		Else
			Arr(0) = Arr(0).Replace("{@html(3)@}", Arr(3))
		End If
		Arr(0) = Arr(0).Replace("{@optional(0)@}", Op_0).Replace("{@optional(1)@}", Op_1).Replace("{@optional(2)@}", Op_2).Replace("{@optional(3)@}", Op_3)
		Body = Arr(0)
		Erase Arr
		Dim ColNum As Short
		InfoDataStr = ""
		' Ai is 0, so every column is emitted. Mid(...,3) removes the first two characters of the
		' name, so I_Title becomes infodata['title'], with its value JavaScript-encoded.
		For ColNum = Ai To Dt.Columns.Count() - 1
			InfoDataStr = InfoDataStr & "infodata['" & Mid(Dt.Columns.Item(ColNum).ColumnName, 3).ToLower() & "']='" & HttpUtility.JavaScriptStringEncode(Dt.Rows(0)(ColNum).ToString()) & "';"
		Next
		' Other keeps its own reference to the table, so it stays reachable through Datas after Dt
		' is set to Nothing.
		MyTemp.OtherLabelObject = New Other
		MyTemp.OtherLabelObject.Datas = Dt
		Dt.Dispose() : Dt = Nothing
		Body = MyTemp.ShowTemplate("", Body)
		MyTemp.OtherLabelObject.Datas.Dispose()
		MyTemp.OtherLabelObject.Datas = Nothing
		MyTemp.OtherLabelObject = Nothing
		MyTemp = Nothing
	End Sub
	''' <summary>
	''' Builds a SET clause that starts with I_Top, so every later fragment begins with a comma. Arr
	''' holds the row's I_Optional flags: 0 picks the text handling, 1 allows color, 2 allows the
	''' preview picture and 3 allows pictures.
	''' </summary>
	Sub Save(ByRef Dt As DataTable)
		Dim Arr() As String = Split(Dt.Rows(0)("I_Optional").ToString, ",")
		Dim SqlStr As String = "I_Top=" & YTGlobal.Strint(Request.Form("Top")).ToString
		' A posted city is applied only when CheckCID leaves CID above 0 and its path contains the
		' session city path. Otherwise the whole save stops with a message.
		If Request.Form("CID") <> Nothing Then
			CID = YTGlobal.Strint(Request.Form("CID"))
			YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)
			If CID > 0 Then
				If InStr(CPath, HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath")) = 0 Then
					Dt.Clear()
					Erase Arr
					Response.Write("您无权操作此地区。")
					Exit Sub
				End If
				SqlStr &= ",I_CityID=" & CID & ",I_CityPath='" & CPath & "'"
			End If
		End If
		'标题
		Dim Msg As String = ""
		If Request.Form("Title") <> Nothing Then
			Dim Title As String = YTGlobal.ReplaceTitle(Request.Form("Title"))
			If Title = "" Then
				Msg &= "\n标题不能为空。"
			Else
				SqlStr &= ",I_Title='" & SqlText(Title) & "'"
			End If
		End If
		'内容
		If Request.Form("Text") <> Nothing Then
			Dim Detail As String = Request.Form("Text")
			' With flag 0 set to "1", the text is converted from UBB to HTML. The result is also
			' written into Dt so the picture count below sees the new text.
			If Arr(0) = "1" Then
				Detail = Ubb.ubb2html(Detail)
			Else
				Detail = YTGlobal.ReplaceText(Detail)
			End If
			If Detail = "" Then
				Msg &= "\n内容不能为空。"
			Else
				Dt.Rows(0)("I_Text") = Detail
				SqlStr &= ",I_Text='" & Detail.Replace("'", "''") & "'"
			End If
		End If
		'真实姓名
		If Request.Form("RealName") <> Nothing Then
			SqlStr &= ",I_RealName='" & SqlText(YTGlobal.ReplaceTitle(Request.Form("RealName"))) & "'"
		End If
		'Email
		If Request.Form("Email") <> Nothing Then
			Dim Email As String = YTGlobal.ReplaceTitle(Request.Form("Email"))
			' An empty email passes validation and is stored as empty, which clears the field.
			If Email <> "" AndAlso YTGlobal.ReTest(Email, "email") = False Then
				Msg &= "\nEmail不合法。"
			Else
				SqlStr &= ",I_Email='" & SqlText(Email) & "'"
			End If
		End If
		'QQ
		If Request.Form("QQ") <> Nothing Then
			Dim QQ As String = YTGlobal.ReplaceTitle(Request.Form("QQ"))
			If QQ <> "" AndAlso YTGlobal.ReTest(QQ, "qq") = False Then
				Msg &= "\nQQ不合法。"
			Else
				SqlStr &= ",I_QQ='" & SqlText(QQ) & "'"
			End If
		End If
		'电话
		If Request.Form("Tel") <> Nothing Then
			Dim Tel As String = YTGlobal.ReplaceTitle(Request.Form("Tel"))
			If Tel <> "" AndAlso YTGlobal.ReTest(Tel, "tel") = False Then
				Msg &= "\n电话号码不合法。"
			Else
				Dim CanTel As Boolean = True
				If Tel <> "" Then
					' Entry 51 of the webset cache is a newline-separated list. A phone number
					' containing any non-empty line is refused; for example, the list "400" and
					' "800" rejects "4001234".
					If YTGlobal.GetCache("webset")(51) <> "" Then
						Dim SiteConfig_TelTest() As String = Split(YTGlobal.GetCache("webset")(51).ToString, vbNewLine)
						For i As Integer = 0 To UBound(SiteConfig_TelTest)
							If SiteConfig_TelTest(i) <> "" AndAlso InStr(Tel, SiteConfig_TelTest(i)) > 0 Then
								CanTel = False
								Msg &= "\n电话号码已被禁用。"
								Exit For
							End If
						Next
						Erase SiteConfig_TelTest
					End If
				End If
				If CanTel = True Then
					SqlStr &= ",I_Tel='" & SqlText(Tel) & "'"
				End If
			End If
		End If
		' Errors from title, text, email, QQ and phone are gathered and reported together before
		' any later field is read, and nothing is written.
		If Msg <> "" Then
			Dt.Clear()
			Erase Arr
			' Msg holds literal \n sequences, which become line breaks inside the JavaScript alert
			' string. The leading one is removed.
			If Left(Msg, 2) = "\n" Then Msg = Mid(Msg, 3)
			Response.Write("<script>alert('" & Msg & "');history.go(-1);</script>")
			Exit Sub
		End If
		'颜色
		If Request.Form("Color") <> Nothing Then
			If Arr(1) = "1" Then
				SqlStr &= ",I_Color='" & SqlText(YTGlobal.ReplaceTitle(Request.Form("Color"))) & "'"
			End If
		End If
		'停止时间
		If Request.Form("StopDate") <> Nothing Then
			Dim StopDate As String = Request.Form("StopDate")
			' StopDate takes either a date or a day count, so "30" means today plus 30 days. It is
			' saved only if it falls at least one day after I_BiddingStopDate.
			If IsDate(StopDate) = False Then
				StopDate = DateAdd(DateInterval.Day, YTGlobal.Strint(StopDate), Today)
			End If
			If DateDiff(DateInterval.Day, CDate(Dt.Rows(0)("I_BiddingStopDate")), CDate(StopDate)) > 0 Then
				SqlStr &= ",I_StopDate='" & CDate(StopDate).ToString & "'"
			End If
		End If
		'推荐
		If Request.Form("Mark") <> Nothing Then
			' Mark can change only while the current I_Mark is below 2. Any posted value other
			' than "1" is stored as 0.
			If CInt(Dt.Rows(0)("I_Mark")) < 2 Then
				Dim Mark As String = Request.Form("Mark")
				If Mark <> "1" Then
					Mark = "0"
				End If
				SqlStr &= ",I_Mark=" & Mark
			End If
		End If
		'预览图
		If Arr(2) = "1" Then
			If Request.Form("PreviewPic") <> Nothing Then
				Dim PreviewPic As String = YTGlobal.ExtractionPic(Dt.Rows(0)("I_RanNum"), YTGlobal.ReplaceTitle(Request.Form("PreviewPic")))
				Dt.Rows(0)("I_PreviewPic") = PreviewPic
				SqlStr &= ",I_PreviewPic='" & SqlText(PreviewPic) & "'"
			End If
		End If
		'图片
		If Arr(3) = "1" Then
			Dim Pic As String = ""
			' In UBB mode, pictures are extracted from I_Text, which reflects the posted text if
			' one was sent.
			If Arr(0) = "1" Then
				Pic = YTGlobal.ExtractionPic(Dt.Rows(0)("I_RanNum"), Dt.Rows(0)("I_Text"))
			Else
				If Request.Form("Pic") <> Nothing Then
					Pic = YTGlobal.ExtractionPic(Dt.Rows(0)("I_RanNum"), YTGlobal.ReplaceTitle(Request.Form("Pic")))
				End If
			End If
			If Pic <> "" Then
				Dt.Rows(0)("I_Pic") = Pic
				SqlStr &= ",I_Pic='" & SqlText(Pic) & "'"
			End If
		End If
		'I_numeric_N
		For TypeNum As Integer = 1 To 5
			If Request.Form("numeric_" & TypeNum) <> Nothing Then
				SqlStr &= ",I_numeric_" & TypeNum
				If IsNumeric(Request.Form("numeric_" & TypeNum)) Then
					' Keeps two decimals with no digit grouping, so "1234.5" becomes 1234.50. A
					' non-numeric value stores 0.
					SqlStr &= "=" & FormatNumber(Request.Form("numeric_" & TypeNum), 2, TriState.True, TriState.False, TriState.False)
				Else
					SqlStr &= "=0"
				End If
			End If
		Next
		'I_date_1
		If Request.Form("date_1") <> Nothing Then
			SqlStr &= ",I_date_1"
			If IsDate(Request.Form("date_1")) Then
				SqlStr &= "='" & CDate(Request.Form("date_1")).ToString & "'"
			Else
				SqlStr &= "='" & (DateAdd(DateInterval.Day, YTGlobal.Strint(Request.Form("date_1")), Today)).ToString & "'"
			End If
		End If
		'I_date_2
		If Request.Form("date_2") <> Nothing Then
			SqlStr &= ",I_date_2"
			If IsDate(Request.Form("date_2")) Then
				SqlStr &= "='" & CDate(Request.Form("date_2")).ToString & "'"
			Else
				SqlStr &= "='" & (DateAdd(DateInterval.Day, YTGlobal.Strint(Request.Form("date_2")), Today)).ToString & "'"
			End If
		End If
		'字符串500
		If Request.Form("Longstr_1") <> Nothing Then
			' Long strings are cut to 500 characters, text_1 and text_2 to 5000, and str_N to 50,
			' each after cleanup.
			SqlStr &= ",I_Longstr_1='" & SqlText(Left(YTGlobal.ReplaceTitle(Request.Form("Longstr_1")), 500)) & "'"
		End If
		'字符串500
		If Request.Form("Longstr_2") <> Nothing Then
			SqlStr &= ",I_Longstr_2='" & SqlText(Left(YTGlobal.ReplaceTitle(Request.Form("Longstr_2")), 500)) & "'"
		End If
		'text_1
		If Request.Form("text_1") <> Nothing Then
			SqlStr &= ",I_text_1='" & SqlText(Left(YTGlobal.ReplaceText(Request.Form("text_1")), 5000)) & "'"
		End If
		'text_2
		If Request.Form("text_2") <> Nothing Then
			SqlStr &= ",I_text_2='" & SqlText(Left(YTGlobal.ReplaceText(Request.Form("text_2")), 5000)) & "'"
		End If
		'int_N
		For IntNum As Integer = 1 To 15
			If Request.Form("int_" & IntNum) <> Nothing Then
				SqlStr &= ",I_int_" & IntNum & "=" & YTGlobal.Strint(Request.Form("int_" & IntNum))
			End If
			If Request.Form("str_" & IntNum) <> Nothing Then
				SqlStr &= ",I_str_" & IntNum & "='" & SqlText(Left(YTGlobal.ReplaceTitle(Request.Form("str_" & IntNum)), 50)) & "'"
			End If
		Next
		If Request.Form("pic_1") <> Nothing Then
			Dim Pic_1 As String = YTGlobal.ExtractionPic(Dt.Rows(0)("I_RanNum"), Left(YTGlobal.ReplaceTitle(Request.Form("pic_1")), 500))
			Dt.Rows(0)("I_pic_1") = Pic_1
			SqlStr &= ",I_pic_1='" & SqlText(Pic_1) & "'"
		End If
		'统计图片个数
		Dim PicNums As Integer = 0
		If Dt.Rows(0)("I_PreviewPic").ToString <> "" Then PicNums = 1
		If Arr(0) = "1" Then
			PicNums += Regex.Matches(Dt.Rows(0)("I_Text"), "<img", RegexOptions.IgnoreCase).Count
		Else
			If Dt.Rows(0)("I_Pic").ToString <> "" Then PicNums += UBound(Split(Dt.Rows(0)("I_Pic").ToString, ",")) + 1
		End If
		If Dt.Rows(0)("I_pic_1").ToString <> "" Then PicNums += UBound(Split(Dt.Rows(0)("I_pic_1").ToString, ",")) + 1
		SqlStr &= ",I_Pics=" & PicNums
		' Receives the three picture fields joined by commas together with I_RanNum, and runs
		' before the UPDATE.
		YTGlobal.UpdateUp(Dt.Rows(0)("I_PreviewPic").ToString & "," & Dt.Rows(0)("I_Pic").ToString & "," & Dt.Rows(0)("I_pic_1").ToString, Dt.Rows(0)("I_RanNum").ToString)
		Dt.Clear()
		Erase Arr
		' The WHERE clause uses ThisID from Page_Load, which was already checked against the city
		' restriction there.
		DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Set " & SqlStr & " Where I_ID=" & ThisID)
		Response.Write("<script>alert('修改成功！');location='Admin_InfoList.aspx';</script>")
		Response.End()
	End Sub
	''' <summary>
	''' Doubles single quotes so the value fits inside a '...' SQL literal. Nothing becomes an empty
	''' string.
	''' </summary>
	Private Shared Function SqlText(ByVal Value As String) As String
		If Value Is Nothing Then Return ""
		Return Value.Replace("'", "''")
	End Function

End Class
''' <summary>
''' Resolves template labels against the first row of Datas.
''' </summary>
Public Class Other
	Public Datas As DataTable
	Public Function OtherLabel(ByVal L As String, ByVal A As String) As String
		Dim RetStr As String = ""
		' Only the label "getinfodata" is recognised, and A is the column name without its "i_"
		' prefix, so "title" reads i_title. An unknown column returns a not-found text around A,
		' and any other label returns a red "invalid" message.
		If L = "getinfodata" Then
			If Datas.Columns.Contains("i_" & A) Then
				Return Datas.Rows(0)("i_" & A).ToString
			Else
				RetStr = "未找到字段" & Chr(-24144) & A & Chr(-24143) & ""
			End If
		Else
			RetStr = "<font color=red>标签" & L & "无效</font>"
		End If
		Return RetStr
	End Function
End Class
