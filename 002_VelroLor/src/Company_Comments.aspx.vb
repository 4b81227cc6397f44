Imports System.Web
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Text
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.Mail

Public Class _Company_Comments
    Inherits System.Web.UI.Page
	''' <summary>
	''' PageID holds the requested list page. It is read from the "Page" query value and raised to 1
	''' when below 1, so a missing or "0" value becomes page 1. It is later passed to the list
	''' helper as CurrentPageIndex.
	''' </summary>
	Dim Key As String
	Dim PageID As Integer
	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		' The company comes from the "ComID" query value. When that converts to 0, DomainToComID
		' supplies it instead.
		Dim ComID As Integer = YTGlobal.Strint(Request.QueryString("ComID"))
		If ComID=0 Then
			ComID = YTGlobal.DomainToComID()
		End If
		PageID=YTGlobal.Strint(Request.QueryString("Page"))
		If PageID<1 Then
			PageID = 1
		End If
		ComInfo.ComID = ComID
		ComInfo.GetComInfo
        If ComInfo.Errstr <> "" Then
			' The message is copied to a local first so it is still available after ComInfo.Clear
			' runs.
			Dim Errstr As String=ComInfo.Errstr
			ComInfo.Clear
			YTGlobal.ShowErr(Errstr)
			Response.End()
		End If
		' Save branch: act is passed through ReplaceTitle and lowercased, then compared with
		' "save". This branch writes the rating and always ends the response itself.
		If LCase(YTGlobal.ReplaceTitle(Request.QueryString("act"))) = "save" Then
            ' blnAutoLogin stays True when the session already held a user id. It turns False when
            ' the id came from the posted name and password, and that choice picks the final
            ' response at 123.
            Dim blnAutoLogin As Boolean = True
            Dim Errstr As String
			If Not YTGlobal.CheckSession("GetCode", "Proof") Then ComInfo.Clear : YTGlobal.ShowErr("验证码错误！")
			YTGlobal.CheckLogin("")
			' The session key is the CacheName app setting plus "_UserID". The same key is read
			' again at 47 so that a successful form login is picked up.
			Dim UserID As Integer = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
			Dim UserName As String = YTGlobal.ReplaceTitle(Request.Form("UserName"))
			Dim UserPass As String = YTGlobal.ReplaceTitle(Request.Form("UserPass"))
			If UserID=0 Then
                blnAutoLogin = False
				' A non-empty string returned by UserLogin is written to the response as it is,
				' and the request ends.
				Errstr = Comm.User.UserLogin(UserName, UserPass, "", true)
				If Errstr <> "" Then
					ComInfo.Clear
					Response.Write(Errstr)
					Response.End()
				End If
				UserID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
			End If
			If UserID=0 Then 
				ComInfo.Clear
				YTGlobal.ShowErr("用户名或密码错误！")
			End If
			If UserID = ComID Then
				ComInfo.Clear
				Response.Write("<script>alert('抱歉！您不能为自已进行点评！');history.go(-1)</script>")
                Response.End()
            End If

            ' Only one comment per user per company per day is allowed. Any existing row for
            ' today's date with a C_ID above 0 rejects the post.
            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select C_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComComments] Where C_ComID=" & ComID & " And C_UserID=" & UserID & " And C_StartDate='" & Date.Today & "'")) > 0 Then
                ComInfo.Clear()
                Response.Write("<script>alert('抱歉！每天只能点评一次！');history.go(-1)</script>")
                Response.End()
            End If


			' Comments holds four project scores at indices 0 to 3. p counts the projects that are
			' configured, and Score becomes their average.
			Dim Comments(3) As Int16
            Dim p As Int16, Score As Int16

			Dim Text As String=YTGlobal.ReplaceTitle(Request.Form("Text"))
			If Text = "" Then 
				ComInfo.Clear
				YTGlobal.ShowErr("请填写点评内容！")
			End If
			
			' ShowCommentsProject(n) returns a project's title. An empty title means the project
			' is not used, so its score stays 0 and it is not counted in p. A configured project
			' posted with score 0 is reported as missing.
			Dim ProjectText As String = ComInfo.ShowCommentsProject(0)
			If ProjectText <> "" Then
				Comments(0) = ytglobal.strint(request.Form("Comments_0"))
				If Comments(0)=0 Then
					ComInfo.Clear
					YTGlobal.ShowErr("请为" & ProjectText & "评分！")
				End If
				p = p + 1
			End If
			ProjectText = ComInfo.ShowCommentsProject(1)
			If ProjectText <> "" Then
				Comments(1) = ytglobal.strint(request.Form("Comments_1"))
				If Comments(1)=0 Then
					ComInfo.Clear
					YTGlobal.ShowErr("请为" & ProjectText & "评分！")
				End If
				p = p + 1
			End If
			ProjectText = ComInfo.ShowCommentsProject(2)
			If ComInfo.ShowCommentsProject(2)<> "" Then
				Comments(2) = ytglobal.strint(request.Form("Comments_2"))
				If Comments(2)=0 Then
					ComInfo.Clear
					YTGlobal.ShowErr("请为" & ProjectText & "评分！")
				End If
				p = p + 1
			End If
			ProjectText = ComInfo.ShowCommentsProject(3)
			If ComInfo.ShowCommentsProject(3) <> "" Then
				Comments(3) = ytglobal.strint(request.Form("Comments_3"))
				If Comments(3)=0 Then
					ComInfo.Clear
					YTGlobal.ShowErr("请为" & ProjectText & "评分！")
				End If
				p = p + 1
			End If
			ComInfo.Clear
			If p > 0 Then
				' Unused projects add 0 to the sum but are not counted in p. For example, three
				' projects rated 5, 4 and 4 give Int(13/3) = 4. If p is 0, Score stays 0 and the
				' clamp below raises it to 1.
				Score = Int((Comments(0) + Comments(1) + Comments(2) + Comments(3)) / p)
			End If
			' The clamp to 1..5 matters because Score names the column updated at 121
			' (U_ComScore_1 to U_ComScore_5).
			If Score<1 Then
				Score=1
			ElseIf Score>5 Then
				Score=5
			End If
			' Single quotes in the text are doubled before it is placed in the SQL literal.
			DbHelper.ExecuteNonQuery("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "ComComments] (C_Comments_0,C_Comments_1,C_Comments_2,C_Comments_3,C_ComID,C_Text,C_UserID,C_Score) Values (" & Comments(0) & "," & Comments(1) & "," & Comments(2) & "," & Comments(3) & "," & ComID & ",'" & Replace(Text, "'", "''") & "'," & UserID & "," & Score & ")")
			' The bucket column matching the score is incremented, together with the total count.
			' For example, score 4 adds 1 to U_ComScore_4 and to U_ComScoreCount.
			DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComScore_" & Score & "=U_ComScore_" & Score & "+1,U_ComScoreCount=U_ComScoreCount+1 Where U_ID=" & ComID)
			' The good-rate is computed after the increment, so U_ComScoreCount is at least 1. For
			' example, buckets 3 to 5 summing to 6 with a count of 8 gives 600/8 = 75.
			DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComHaoScoreRate=(U_ComScore_3+U_ComScore_4+U_ComScore_5)*100/U_ComScoreCount Where U_ID=" & ComID)
            If blnAutoLogin Then
                Response.Write("<script>alert('恭喜您，点评成功！');location='" & YTGlobal.PageLink("Comments.aspx?ComID=" & ComID) & "';</script>")
            Else
                ' For a form login, the success script is handed to CityLogin along with a jslogin
                ' URL. That URL carries the user name, a 16-length MD5 of the password, and a
                ' 32-length MD5 of name, hashed password and CacheName.
                Dim RedirectUrl As String = "alert('恭喜您，点评成功！');location='" & YTGlobal.PageLink("Comments.aspx?ComID=" & ComID) & "';"
                Comm.User.CityLogin(RedirectUrl, "jslogin.aspx?act=logo&un=" & UserName & "&up=" & YTGlobal.MD5(UserPass, 16) & "&u=" & YTGlobal.MD5(UserName & YTGlobal.MD5(UserPass, 16) & ConfigurationManager.AppSettings("CacheName"), 32))
            End If
			Response.End()
		End If
		ComInfo.LoadTemplate("Comments")
        If ComInfo.Errstr <> "" Then
			Dim Errstr As String=ComInfo.Errstr
			ComInfo.Clear
			YTGlobal.ShowErr(Errstr)
			Response.End()
		End If
        ' The "Comments" template is split on "∮". Part 0 is the page, 1 the head, 2 the list, 3
        ' the bottom, 4 the filter rules, 5 the field list and 6 the default page size, so at
        ' least seven parts are required.
        Dim TemplateArray() As String = Split(ComInfo.TemplateText, "∮")
		If UBound(TemplateArray)<6 Then
			ComInfo.Clear
			TemplateArray=Nothing
			YTGlobal.ShowErr("模板文件错误！")
		End If
		' The page size comes from the "s" query value, then from template part 6, then falls back
		' to 10.
		Dim Size As Integer = YTGlobal.Strint(Request.QueryString("s"))
		If Size=0 Then
			Size=YTGlobal.Strint(TemplateArray(6))
			If Size=0 Then
				Size=10
			End If
		End If
		' The filter joins comments to their authors through C_UserID=U_ID and restricts them to
		' this company.
		Dim Wherestr As String="C_ComID=" & ComID & " And C_UserID=U_ID"
		If TemplateArray(5)="" OrElse TemplateArray(5)="*" Then
			TemplateArray(5)="C_ID,C_Comments_0,C_Comments_1,C_Comments_2,C_Comments_3,C_Text,C_StartDate,U_UserName,U_ID"
		End If
        ' Each CRLF line of part 4 must be "name:type:clause". The query value with that name is
        ' converted by type: 3 gives an integer (0 kept), 2 keeps only valid dates, 1 doubles
        ' quotes, and any other type gives an integer with 0 dropped. For example,
        ' "cat:0:C_Cat={@value@}" with cat=7 appends " And C_Cat=7".
        If TemplateArray(4) <> "" Then
            Dim Ss() As String, S() As String
            Dim tmax, othervalue As String
            Ss = Split(TemplateArray(4), vbCrLf)
            For i As Integer = 0 To UBound(Ss)
                If Ss(i) <> "" Then
                    S = Split(Ss(i), ":")
                    If UBound(S) = 2 Then
                        If S(0) <> "" Then
                            othervalue = YTGlobal.ReplaceTitle(Request.QueryString(S(0)))
                            tmax = S(1)
                            If tmax = "3" Then
                                othervalue = YTGlobal.Strint(othervalue)
                            ElseIf tmax = "2" Then
                                If Not IsDate(othervalue) Then
                                    othervalue = ""
                                End If
                            ElseIf tmax = "1" Then
                                othervalue = Replace(YTGlobal.ReplaceTitle(othervalue), "'", "''")
                            Else
                                If YTGlobal.Strint(othervalue) = 0 Then
                                    othervalue = ""
                                Else
                                    othervalue = YTGlobal.Strint(othervalue)
                                End If
                            End If
                            If othervalue <> "" Then
                                If S(2) <> "" Then
                                    Wherestr = Wherestr & " And " & Replace(S(2), "{@value@}", othervalue)
                                End If
                            End If
                        End If
                    End If
                    S = Nothing
                End If
            Next
            Ss = Nothing
        End If
        Dim Template As String = TemplateArray(0), TemplateHead As String = TemplateArray(1), TemplateList As String = TemplateArray(2), TemplateBottom As String = TemplateArray(3)
        Dim Label As New Template
		' The Other instance carries the fields, filter, page size and page index that the list
		' labels use.
		Label.OtherLabelObject=New [Other]
		Label.OtherLabelObject.ReturnFields=TemplateArray(5)
		Label.OtherLabelObject.WhereStr=Wherestr
		Label.OtherLabelObject.PageSize=Size
		Label.OtherLabelObject.CurrentPageIndex=PageID
		TemplateArray=Nothing
		Response.Write(Label.ShowTemplate("", YTGlobal.Head(Label, Template, TemplateHead, TemplateList)))
		Response.Write(Label.ShowTemplate("", TemplateBottom))
		Label.OtherLabelObject=Nothing
		Label=Nothing
        ComInfo.Clear()
    End Sub
    Public Class [Other]
        Public PageSize As Integer
        Public CurrentPageIndex As Integer
        Public WhereStr, ReturnFields As String
        ''' <summary>
        ''' RecordCount = -1 marks "not yet counted", so the COUNT query runs once however many
        ''' labels call ExeCount. PageCount stays 1 when there are no rows.
        ''' </summary>
        Private RecordCount = -1, PageCount = 1
        Sub ExeCount()
            If RecordCount = -1 Then
                RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComComments],[" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where " & WhereStr))
                If RecordCount > 0 Then
                    If RecordCount Mod PageSize = 0 Then
                        ' This is ceiling division: 23 rows at size 10 gives 23\10 = 2, and the
                        ' remainder adds a page, giving 3.
                        PageCount = RecordCount \ PageSize
                    Else
                        PageCount = RecordCount \ PageSize + 1
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' A(0) is the text returned when there are no records, and A(1) is the row template. A
        ''' name starting with "my_" is loaded as a stored label. RecordCount must already be set by
        ''' ExeCount, otherwise -1 skips the empty shortcut.
        ''' </summary>
        Function ProductList(ByVal Argument As String) As String
            Dim A() As String = YTGlobal.SplitArgument(Argument, 1)
            Dim backstr As String = A(0)
            If RecordCount = 0 Then
                A = Nothing
                ProductList = backstr
                Exit Function
            End If
            Dim Template As String
            If Left(A(1), 3) = "my_" Then
                Template = YTGlobal.LoadLabel(A(1))
            Else
                Template = A(1)
            End If
            If Template = "" Then
                ProductList = Chr(-24144) & A(1) & Chr(-24143) & "标签不存在或非法!"
                Exit Function
            End If
            A = Nothing
            Dim db As SqlDataReader, fcount As Integer
            Dim Tempstr As String
            ' The two tables are passed comma-joined, and the join condition is in WhereStr. Rows
            ' come newest C_ID first, and the precomputed count is passed along.
            Dim Params() As SqlParameter = {New SqlParameter("@Fieldstr", ReturnFields), New SqlParameter("@tblName", ConfigurationManager.AppSettings("TablePrefix") & "ComComments," & ConfigurationManager.AppSettings("TablePrefix") & "User"), New SqlParameter("@Where", WhereStr), New SqlParameter("@Orderby", "Order By C_ID Desc"), New SqlParameter("@pageSize", PageSize), New SqlParameter("@page", CurrentPageIndex), New SqlParameter("@Counts", RecordCount)}
            db = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", Params)
            If db.HasRows Then
                Dim backstr2 As New StringBuilder
                Do While db.Read
                    Tempstr = Template
                    For fcount = 0 To db.FieldCount - 1
                        ' The placeholder is built from the column name lowercased with its first
                        ' two characters dropped: "C_Text" becomes {@text@}. C_ID and U_ID both
                        ' map to {@id@}, so the one listed first fills every occurrence.
                        Tempstr = Replace(Tempstr, "{@" & Mid(LCase(db.GetName(fcount)), 3) & "@}", db(fcount).ToString)
                    Next
                    backstr2.Append(Tempstr)
                Loop
                backstr = backstr2.ToString
                backstr2 = Nothing
            End If
            db.Close()
            ProductList = backstr
            db = Nothing
        End Function
        ''' <summary>
        ''' Label names are matched case-insensitively. "counts" returns RecordCount, "nextpage"
        ''' splits its argument into three parts for the pager, and an unknown label returns its own
        ''' name.
        ''' </summary>
        Public Function OtherLabel(ByVal L As String, ByVal A As String) As String
            Dim B() As String
            Select Case LCase(L)
                Case "listpagecycle"
                    ExeCount()
                    OtherLabel = ProductList(A)
                Case "counts"
                    ExeCount()
                    OtherLabel = RecordCount
                Case "nextpage"
                    ExeCount()
                    B = YTGlobal.SplitArgument(A, 2)
                    OtherLabel = YTGlobal.NextPage(RecordCount, PageSize, CurrentPageIndex, PageCount, YTGlobal.Strint(B(0)), YTGlobal.Strint(B(1)), B(2))
                    B = Nothing
                Case Else
                    OtherLabel = L
            End Select
        End Function
    End Class
End Class
