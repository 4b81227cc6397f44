''' <summary>
''' Renders a paged news list. It builds a SQL filter from the city, the category (NID) and the
''' title key (Key), takes an ordering from o, and renders the "newslist" template, whose fifth
''' section supplies a default page size. The nested Other class carries the filter, order, page
''' size and page index. Each of its labels (newspagelist, counts, nextpage) calls ExeCount first,
''' which runs the count query once and caches the record and page counts for later labels.
''' NewsPageList fetches the current page through the YT_Page stored procedure and fills a label
''' pattern once per row.
''' </summary>
Public Class _NEWSLIST
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim CName As String = ""
        Dim CPath As String = ""
        Dim CID, CPID, CRootID As Integer
        Dim TitleStr As String = ""
        ' City values are filled through GetCID's ByRef arguments, while the category ID is read
        ' from the NID query value and checked by CheckNID.
        Comm.YTGlobal.GetCID(CID, CPath, CPID, CName, CRootID)

        Dim NName As String = ""
        Dim NPath As String = ""
        Dim NID As Integer = Comm.YTGlobal.Strint(Request.QueryString("NID"))
        Dim NPID As Integer
        Dim NRootID As Integer
        Comm.YTGlobal.CheckNID(NID, NPath, NPID, NName, NRootID)

        If Not IsNothing(Request.QueryString("Key")) Then
            TitleStr = Comm.YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        End If

        Dim page As Integer = Comm.YTGlobal.Strint(Request.QueryString("Page"))

        ' Any page value below 1 is raised to 1.
        If page < 1 Then page = 1

        Dim Orderstr As String, WhereStr As String = "N_Mark=0"

        If CID > 0 Then
            ' The prefix match selects every row whose city path starts with CPath; the category
            ' filter below works the same way.
            WhereStr &= " And N_CityPath Like '" & CPath & "%'"
        End If

        If NID > 0 Then
            WhereStr &= " And N_CategoryPath Like '" & NPath & "%'"
        End If

        ' Single quotes in the key are doubled so the text stays inside the Like literal.
        If TitleStr <> "" Then WhereStr &= " And N_Title Like '%" & Replace(TitleStr, "'", "''") & "%'"

        Orderstr = "Order By "
        ' o=1, 2 or 3 puts N_Tj, N_Hdp or N_Popularity first; any other value leaves only N_ID
        ' Desc. For example, o=3 gives "Order By N_Popularity Desc,N_ID Desc".
        Select Case Comm.YTGlobal.Strint(Request.QueryString("o"))
            Case 1 '推荐
                Orderstr &= "N_Tj Desc,"
            Case 2 '热贴
                Orderstr &= "N_Hdp Desc,"
            Case 3 '人气
                Orderstr &= "N_Popularity Desc,"
        End Select
        Orderstr &= "N_ID Desc"

        Dim T As New Comm.Template
        T.CID = CID
        T.CPath = CPath
        T.CPID = CPID
        T.CName = CName
        T.CRootID = CRootID
        T.NID = NID
        T.NPath = NPath
        T.NPID = NPID
        T.NName = NName
        T.NRootID = NRootID

        Dim c() As String = Split(T.LoadTemplate("newslist"), "∮")
        ' Five sections are needed here, one more than the single-item page, because the fifth
        ' holds the page size.
        If UBound(c) < 4 Then
            c = Nothing
            T = Nothing
            Comm.YTGlobal.ShowErr("模板文件错误！")
            Response.End()
        End If

        ' Page size is taken from query s, then from template section 4, then falls back to 10; a
        ' zero or negative value at either step falls through to the next.
        Dim PageSize As Integer = Comm.YTGlobal.Strint(Request.QueryString("s"))
        If PageSize <= 0 Then PageSize = Comm.YTGlobal.Strint(c(4))
        If PageSize <= 0 Then PageSize = 10

        Dim head As String = c(0)
        Dim jsfile As String = c(1)
        Dim css As String = c(2)
        Dim body As String = c(3)
        c = Nothing

        ' Other receives the filter, order and paging values before ShowTemplate runs, because its
        ' labels read them.
        T.OtherLabelObject = New Other
        T.OtherLabelObject.WhereStr = WhereStr
        T.OtherLabelObject.OrderStr = Orderstr

        T.OtherLabelObject.PageSize = PageSize
        T.OtherLabelObject.CurrentPageIndex = page

        Response.Write(T.ShowTemplate("", Comm.YTGlobal.Head(T, head, jsfile, css)))

        Response.Write(T.ShowTemplate("", body))

        T.OtherLabelObject = Nothing
        T = Nothing
    End Sub

    Public Class Other
        Public PageSize As Integer
        Public CurrentPageIndex As Integer
        Public WhereStr As String, OrderStr As String
        ''' <summary>
        ''' RecordCount = -1 marks that no count has been taken yet. PageCount stays 1 when the
        ''' filter matches nothing.
        ''' </summary>
        Private RecordCount As Object = -1, PageCount As Object = 1

        Public Sub ExeCount()
            ' The sentinel check makes the count query run at most once per Other instance,
            ' however many labels call this.
            If RecordCount = -1 Then
                RecordCount = Convert.ToInt32(Data.DbHelper.ExecuteScalar(CommandType.Text, "Select Count(N_ID) From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "News] Where " & WhereStr))
                If RecordCount > 0 Then
                    ' With 25 records and a page size of 10, 25 Mod 10 = 5, so PageCount = 25 \ 10
                    ' + 1 = 3; with 20 records it is exactly 2.
                    If RecordCount Mod PageSize = 0 Then
                        PageCount = RecordCount \ PageSize
                    Else
                        PageCount = RecordCount \ PageSize + 1
                    End If
                End If
            End If
        End Sub

        Public Function NewsPageList(ByVal Argument As String) As String
            Dim Label As String
            ' An argument starting with "my_" names a stored label that LoadLabel fetches; any
            ' other argument is used as the row pattern itself.
            If Left(Argument, 3) = "my_" Then
                Label = Comm.YTGlobal.LoadLabel(Argument)
            Else
                Label = Argument
            End If
            If Label = "" Then
                Return [Chr](-24144) & Argument & [Chr](-24143) & "标签不存在或非法!"
            Else
                Dim Sb As New System.Text.StringBuilder, s As String, n As Integer, DR As SqlClient.SqlDataReader
                ' @Counts passes the cached RecordCount, so ExeCount must run before this;
                ' OtherLabel makes that call.
                Dim Parms() As Common.DbParameter = {New SqlClient.SqlParameter("@Fieldstr", "N_ID,N_Title,N_CityID,N_CityPath,N_CategoryID,N_CategoryPath,N_Url,N_Previewpic,N_Text,N_Source,N_Author,N_Popularity,N_Tj,N_Hdp,N_RanNum,N_StartDate"), New SqlClient.SqlParameter("@tblName", Configuration.ConfigurationManager.AppSettings("TablePrefix") & "News"), New SqlClient.SqlParameter("@Where", WhereStr), New SqlClient.SqlParameter("@Orderby", OrderStr), New SqlClient.SqlParameter("@pageSize", PageSize), New SqlClient.SqlParameter("@page", CurrentPageIndex), New SqlClient.SqlParameter("@Counts", RecordCount)}
                DR = Data.DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", Parms)
                If DR.HasRows Then
                    While DR.Read
                        s = Label
                        For n = 0 To DR.FieldCount - 1
                            ' The placeholder is the lowercased column name without its first two
                            ' characters, so N_Title fills {@title@}.
                            s = Replace(s, "{@" & Mid(LCase(DR.GetName(n)), 3) & "@}", DR(n).ToString)
                        Next
                        Sb.Append(s)
                    End While
                    DR.Close()
                    Return Sb.ToString
                Else
                    DR.Close()
                    ' An empty page returns this fixed text instead of an empty string.
                    Return "暂无"
                End If
            End If
        End Function

        Public Function OtherLabel(ByVal L As String, ByVal A As String) As String
            Select Case LCase(L)
                Case "newspagelist"
                    ExeCount()
                    Return NewsPageList(A)
                Case "counts"
                    ExeCount()
                    Return RecordCount
                Case "nextpage"
                    ExeCount()
                    Dim b() As String = Comm.YTGlobal.SplitArgument(A, 2)
                    ' SplitArgument(A, 2) supplies three parts; the first two go in as integers
                    ' and the third as text, alongside the cached counts and the current page.
                    Return Comm.YTGlobal.NextPage(RecordCount, PageSize, CurrentPageIndex, PageCount, Comm.YTGlobal.Strint(b(0)), Comm.YTGlobal.Strint(b(1)), b(2))
                Case Else
                    ' Any other label name is returned unchanged.
                    Return L
            End Select
        End Function

    End Class
End Class
