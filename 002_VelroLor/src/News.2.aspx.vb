Imports System.Data.SqlClient
Imports System.Text
Imports System.Configuration
Imports VelroLor.Data
Imports VelroLor.Comm

Public Class _Company_News
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds the single news row read in Page_Load; it is handed to the nested Other object so that
    ''' template labels can read its fields.
    ''' </summary>
    Private Dt As DataTable

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' YTGlobal.Strint turns the query value into an Integer, so only a number is concatenated
        ' into the SQL below.
        Dim ID As Integer = YTGlobal.Strint(Request.QueryString("ID"))
        ' The table name is the TablePrefix app setting followed by ComNews, and the row is
        ' matched on its N_ID key.
        Dt = DbHelper.ExecuteDataset("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Where N_ID=" & ID).Tables(0)
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Dt = Nothing
            ComInfo.Clear()
            YTGlobal.ShowErr("新闻不存在或已被删除！")
        End If
        ' The row's company id decides which company's News template ComInfo loads, so it has to
        ' be set before LoadTemplate.
        ComInfo.ComID = CInt(Dt.Rows(0)("N_ComID"))
        ComInfo.LoadTemplate("News")
        ' A non-empty Errstr means the template could not be loaded. The message is copied into
        ' TempErr before ComInfo.Clear() runs, so the text shown is the one read before clearing.
        If ComInfo.Errstr <> "" Then
            Dt.Dispose()
            Dt = Nothing
            Dim TempErr As String = ComInfo.Errstr
            ComInfo.Clear()
            YTGlobal.ShowErr(TempErr)
            Response.End()
        End If
        ' The template text is cut on the ∮ character. Sections 0 to 3 are head, body, foot and
        ' the single-item part, so the template needs at least three separators or indexing
        ' ATemplate(3) throws.
        Dim ATemplate() As String = Split(ComInfo.TemplateText, "∮")
        Dim Str_Head As String = ATemplate(0)
        Dim Str_Body As String = ATemplate(1)
        Dim Str_Foot As String = ATemplate(2)
        Dim Str_One As String = ATemplate(3)
        ATemplate = Nothing
        Dim tp As New Template
        ' A fresh Other instance is given the row table, so its OtherLabel can answer getnewsdata
        ' labels for this item.
        tp.OtherLabelObject = New Other()
        tp.OtherLabelObject.Dt = Dt
        Dt.Dispose()
        Dt = Nothing
        ' Head, body and foot are first combined by YTGlobal.Head and rendered; the single-item
        ' section is rendered and written after them.
        Response.Write(tp.ShowTemplate("", YTGlobal.Head(tp, Str_Head, Str_Body, Str_Foot)))
        Response.Write(tp.ShowTemplate("", Str_One))
        tp.OtherLabelObject.Dt.Dispose()
        tp.OtherLabelObject.Dt = Nothing
        tp.OtherLabelObject = Nothing
        tp = Nothing
        ComInfo.Clear()
        ' The popularity counter is raised by one only after both sections have been written.
        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Set N_Popularity=N_Popularity+1 Where N_ID=" & ID)
    End Sub
    Public Class Other
        Public Dt As DataTable
        ''' <summary>
        ''' Label L selects the action and A is its argument. For getnewsdata, A names a column
        ''' without its N_ prefix, so A = "Title" reads N_Title from the first row. A missing column
        ''' yields 未找到字段 followed by A between two fixed characters, and any other label is returned
        ''' unchanged.
        ''' </summary>
        Public Function OtherLabel(ByVal L, ByVal A) As String
            Dim ReStr As String = ""
            Select Case L
                Case "getnewsdata"
                    If Dt.Columns.Contains("N_" & A) Then
                        ReStr = Dt.Rows(0).Item("N_" & A).ToString()
                    Else
                        ReStr = "未找到字段" & Chr(-24144) & A & Chr(-24143)
                    End If
                Case Else
                    ReStr = L
            End Select
            Return ReStr
        End Function
    End Class
End Class

Public Class _Company_NewsList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Title search text taken from the Key query value after YTGlobal.ReplaceTitle; when it is
    ''' empty, no title filter is added.
    ''' </summary>
    Private Key As String
    ''' <summary>
    ''' One-based page number; Page_Load raises any value below 1 to 1.
    ''' </summary>
    Private PageID As Integer
    ''' <summary>
    ''' Carries the paging inputs set by Page_Load and renders the list labels. The record count is
    ''' queried at most once per instance.
    ''' </summary>
    Public Class Other
        Public PageSize As Integer
        Public CurrentPageIndex As Integer
        Public WhereStr As String
        Public ReturnFields As String
        Public OrderStr As String
        ''' <summary>
        ''' -1 marks "not counted yet". PageCount starts at 1, so an empty result still reports one
        ''' page.
        ''' </summary>
        Private RecordCount = -1
        Private PageCount = 1
        ''' <summary>
        ''' Counts matching rows and derives PageCount by ceiling division. For 25 rows and PageSize
        ''' 10, 25 Mod 10 = 5, so the count is 25 \ 10 + 1 = 3 pages. PageSize must be nonzero;
        ''' Page_Load substitutes 10 when no size is given.
        ''' </summary>
        Sub ExeCount()
            If RecordCount = -1 Then
                RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(N_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Where " & WhereStr))
                If RecordCount > 0 Then
                    If RecordCount Mod PageSize = 0 Then
                        PageCount = RecordCount \ PageSize
                    Else
                        PageCount = RecordCount \ PageSize + 1
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Argument splits into a fallback text, returned when there are no records, and a row
        ''' template. When Argument starts with "my_", the second part is instead a label name
        ''' resolved through YTGlobal.LoadLabel. RecordCount is only meaningful once ExeCount has
        ''' run, which OtherLabel does first.
        ''' </summary>
        Function ProductList(ByVal Argument As String) As String
            Dim arrArgument() As String = YTGlobal.SplitArgument(Argument, 1)
            Dim ReStr As String = arrArgument(0)
            Dim TemplateStr As String
            If RecordCount = 0 Then
                arrArgument = Nothing
                Return ReStr
            End If
            If Left(Argument, 3) = "my_" Then
                TemplateStr = YTGlobal.LoadLabel(arrArgument(1))
            Else
                TemplateStr = arrArgument(1)
            End If
            arrArgument = Nothing
            ' An empty row template produces an error message instead of a list.
            If TemplateStr = "" Then
                Return Chr(-24144) & TemplateStr & Chr(-24143) & "标签不存在或非法!"
            End If
            ' The YT_Page stored procedure receives the field list, table, filter, order, page
            ' size, page number and the already known row count, and returns that page's rows.
            Dim dr As SqlDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlClient.SqlParameter("@Fieldstr", ReturnFields), New SqlClient.SqlParameter("@tblName", ConfigurationManager.AppSettings("TablePrefix") & "ComNews"), New SqlClient.SqlParameter("@Where", WhereStr), New SqlClient.SqlParameter("@Orderby", OrderStr), New SqlClient.SqlParameter("@pageSize", PageSize), New SqlClient.SqlParameter("@page", CurrentPageIndex), New SqlClient.SqlParameter("@Counts", RecordCount))
            If dr.HasRows Then
                Dim m As New StringBuilder()
                Dim _Str As String
                While dr.Read()
                    _Str = TemplateStr
                    ' Each column name is lowercased and its first two characters (the n_ prefix)
                    ' dropped, so column N_Title fills every {@title@} in the template. The
                    ' comparison is binary, so placeholders must be lowercase.
                    For i As Integer = 0 To dr.FieldCount - 1
                        _Str = Replace(_Str, "{@" & Mid(LCase(dr.GetName(i)), 3) & "@}", dr.Item(i).ToString(), 1, -1, CompareMethod.Binary)
                    Next
                    m.Append(_Str)
                End While
                ' When the reader has no rows, ReStr keeps the fallback text from the first
                ' argument.
                ReStr = m.ToString()
                m = Nothing
            End If
            dr.Close()
            Return ReStr
        End Function
        ''' <summary>
        ''' Labels are matched case-insensitively. Each known label calls ExeCount first, so
        ''' RecordCount and PageCount are filled before use. nextpage splits A into two integers and
        ''' a string and passes them to YTGlobal.NextPage with the paging state.
        ''' </summary>
        Function OtherLabel(ByVal L As String, ByVal A As String) As String
            Dim ReStr As String
            Dim arrArgument() As String
            Select Case LCase(L)
                Case "listpagecycle"
                    ExeCount()
                    ReStr = ProductList(A)
                Case "counts"
                    ExeCount()
                    ReStr = RecordCount
                Case "nextpage"
                    ExeCount()
                    arrArgument = YTGlobal.SplitArgument(A, 2)
                    ReStr = YTGlobal.NextPage(RecordCount, PageSize, CurrentPageIndex, PageCount, YTGlobal.Strint(arrArgument(0)), YTGlobal.Strint(arrArgument(1)), arrArgument(2))
                    arrArgument = Nothing
                Case Else : ReStr = L
            End Select
            Return ReStr
        End Function
    End Class
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ComID As Integer = YTGlobal.Strint(Request.QueryString("ComID"))
        Dim TID As Integer
        Dim TPath As String = ""
        Dim TPID As Integer
        Dim TName As String = ""
        Dim TRootID As Integer
        TID = YTGlobal.Strint(Request.QueryString("TID"))
        ' The category variables are passed to YTGlobal.CheckPID along with ComID and TID, and are
        ' later copied onto the template object.
        YTGlobal.CheckPID(ComID, TID, TPath, TPID, TName, TRootID, 1)
        ' With no ComID in the query, the company is taken from YTGlobal.DomainToComID.
        If ComID = 0 Then
            ComID = YTGlobal.DomainToComID()
        End If
        If Not IsNothing(Request.QueryString("Key")) Then
            Key = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        End If
        PageID = YTGlobal.Strint(Request.QueryString("Page"))
        If PageID < 1 Then
            PageID = 1
        End If
        ComInfo.ComID = ComID
        ComInfo.LoadTemplate("NewsList")
        If ComInfo.Errstr <> "" Then
            Dim TempErr As String = ComInfo.Errstr
            ComInfo.Clear()
            YTGlobal.ShowErr(TempErr)
            Response.End()
        End If
        Dim ATemplate() As String = Split(ComInfo.TemplateText, "∮")
        ' The list template needs at least seven sections: 4 holds sort rules, 5 the field list
        ' and 6 the default page size.
        If UBound(ATemplate) < 6 Then
            ComInfo.Clear()
            ATemplate = Nothing
            YTGlobal.ShowErr("模板文件错误！")
        End If
        Dim i As Integer
        Dim S() As String
        Dim SortField As String
        ' The field list is lowercased and always gets an id column, then every name is prefixed
        ' with n_. For example, "title,time" becomes "n_title,n_time,n_id", and an empty list or
        ' "*" becomes "n_id,n_title".
        ATemplate(5) = LCase(ATemplate(5))
        If ATemplate(5) = "" OrElse ATemplate(5) = "*" Then
            ATemplate(5) = "id,title"
        ElseIf InStr("," & ATemplate(5) & ",", ",id,") = 0 Then
            ATemplate(5) += ",id"
        End If
        ATemplate(5) = "n_" & Replace(ATemplate(5), ",", ",n_")
        ' Page size comes from the s query value first, then from template section 6, and falls
        ' back to 10.
        Dim ListNum As Integer = YTGlobal.Strint(Request.QueryString("s"))
        If ListNum = 0 Then
            ListNum = YTGlobal.Strint(ATemplate(6))
            If ListNum = 0 Then ListNum = 10
        End If
        Dim arrListOrder() As String
        ' The filter always limits rows to the company. It adds a category path prefix match when
        ' TID is set and a title substring match when Key is set, with single quotes doubled.
        Dim Argument As String = "n_ComID=" & ComID
        If TID > 0 Then
            Argument += " And n_ComCategoryPath Like '" & TPath & "%'"
        End If
        If Key <> "" Then
            Argument &= " And N_Title Like '%" & Replace(Key, "'", "''") & "%'"
        End If
        ' The default order is newest id first. Each non-empty line of section 4 has the form
        ' param:value:order, and the first line whose query parameter equals value as an integer
        ' supplies the order; for example, "o:1:N_Title" applies when the query has o=1.
        SortField = "N_ID Desc"
        If ATemplate(4) <> "" Then
            S = Split(ATemplate(4), Chr(13) & Chr(10))
            For i = 0 To UBound(S)
                If S(i) <> "" Then
                    arrListOrder = Split(S(i), ":")
                    If UBound(arrListOrder) = 2 AndAlso YTGlobal.Strint(Request.QueryString(arrListOrder(0))) = YTGlobal.Strint(arrListOrder(1)) Then
                        SortField = arrListOrder(2)
                        Exit For
                    End If
                    arrListOrder = Nothing
                End If
            Next
            S = Nothing
        End If
        ' Any sort term without a direction gets " asc", so "n_id desc,n_title" becomes "order by
        ' n_id desc,n_title asc". A matched rule with an empty order leaves SortField empty, and
        ' then no Order By clause is built.
        If SortField <> "" Then
            arrListOrder = Split(LCase(SortField), ",")
            For i = 0 To UBound(arrListOrder)
                If Right(arrListOrder(i), 4) <> " asc" AndAlso Right(arrListOrder(i), 5) <> " desc" Then
                    arrListOrder(i) += " asc"
                End If
            Next
            SortField = Replace("Order By " & Join(arrListOrder, ","), "  ", " ")
            arrListOrder = Nothing
        End If
        Dim Str_Head As String = ATemplate(0)
        Dim Str_Body As String = ATemplate(1)
        Dim Str_Foot As String = ATemplate(2)
        Dim Str_One As String = ATemplate(3)
        ' The template gets the category details, and the Other object gets the field list,
        ' filter, order, page size and page number before rendering.
        Dim tp As New Template
        tp.TID = TID
        tp.TPath = TPath
        tp.TPID = TPID
        tp.TName = TName
        tp.TRootID = TRootID
        tp.OtherLabelObject = New Other()
        tp.OtherLabelObject.ReturnFields = ATemplate(5)    '传递参数，字段内容
        ATemplate = Nothing
        tp.OtherLabelObject.WhereStr = Argument
        tp.OtherLabelObject.OrderStr = SortField
        tp.OtherLabelObject.PageSize = ListNum
        tp.OtherLabelObject.CurrentPageIndex = PageID
        Response.Write(tp.ShowTemplate("", YTGlobal.Head(tp, Str_Head, Str_Body, Str_Foot)))
        Response.Write(tp.ShowTemplate("", Str_One))
        tp.OtherLabelObject = Nothing
        tp = Nothing
        ComInfo.Clear()
    End Sub
End Class

Public Class _Company_Photos
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds the photo row read in Page_Load for use by the nested Other object.
    ''' </summary>
    Private Dt As DataTable

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ID As Integer = YTGlobal.Strint(Request.QueryString("ID"))
        ' Same lookup pattern as the news page, using the ComPhotos table keyed by P_ID.
        Dt = DbHelper.ExecuteDataset("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where P_ID=" & ID).Tables(0)
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Dt = Nothing
            ComInfo.Clear()
            YTGlobal.ShowErr("图片不存在或已被删除！")
        End If
        ComInfo.ComID = CInt(Dt.Rows(0)("P_ComID"))
        ComInfo.LoadTemplate("Photos")
        If ComInfo.Errstr <> "" Then
            Dt.Dispose()
            Dt = Nothing
            Dim TempErr As String = ComInfo.Errstr
            ComInfo.Clear()
            YTGlobal.ShowErr(TempErr)
            Response.End()
        End If
        Dim ATemplate() As String = Split(ComInfo.TemplateText, "∮")
        Dim Str_Head As String = ATemplate(0)
        Dim Str_Body As String = ATemplate(1)
        Dim Str_Foot As String = ATemplate(2)
        Dim Str_One As String = ATemplate(3)
        ATemplate = Nothing
        Dim tp As New Template
        tp.OtherLabelObject = New Other()
        tp.OtherLabelObject.Dt = Dt
        ' The current photo id is the anchor for the previous and next neighbour lookups.
        tp.OtherLabelObject.ThisID = ID
        Dt.Dispose()
        Dt = Nothing
        Response.Write(tp.ShowTemplate("", YTGlobal.Head(tp, Str_Head, Str_Body, Str_Foot)))
        Response.Write(tp.ShowTemplate("", Str_One))
        tp.OtherLabelObject.Dt.Dispose()
        tp.OtherLabelObject.Dt = Nothing
        tp.OtherLabelObject = Nothing
        tp = Nothing
        ComInfo.Clear()
        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Set P_Popularity=P_Popularity+1 Where P_ID=" & ID)
    End Sub
    ''' <summary>
    ''' -1 in UpID or DownID means that neighbour has not been looked up yet. 0 means no neighbour
    ''' exists, and the title and picture fields then stay unset.
    ''' </summary>
    Public Class Other
        Public Dt As DataTable
        Public ThisID As Integer
        Private UpID As Integer = -1
        Private DownID As Integer = -1
        Private UpTitle As String
        Private UpPic As String
        Private DownTitle As String
        Private DownPic As String
        ''' <summary>
        ''' getphotosdata reads column "P_" &amp; A from the row. The up and down labels trigger
        ''' GetUp or GetDown, whose results are cached, so several labels on one page cost at most
        ''' one query per direction.
        ''' </summary>
        Public Function OtherLabel(ByVal L, ByVal A) As String
            Select Case LCase(L)
                Case "getphotosdata"
                    If Dt.Columns.Contains("P_" & A) Then
                        Return Dt.Rows(0).Item("P_" & A).ToString()
                    Else
                        Return "未找到字段" & Chr(-24144) & A & Chr(-24143)
                    End If
                Case "upid"
                    GetUp()
                    Return UpID
                Case "uppic"
                    GetUp()
                    Return UpPic
                Case "uptitle"
                    GetUp()
                    Return UpTitle
                Case "downid"
                    GetDown()
                    Return DownID
                Case "downpic"
                    GetDown()
                    Return DownPic
                Case "downtitle"
                    GetDown()
                    Return DownTitle
                Case Else
                    Return L
            End Select
        End Function
        Public Sub GetUp()
            If UpID = -1 Then
                ' Picks the nearest higher P_ID within the current company, since rows are sorted
                ' ascending and only the top one is taken. With ids 3, 5 and 9 and ThisID 5, UpID
                ' becomes 9.
                Dim Dt As DataTable = DbHelper.ExecuteDataset("Select Top 1 P_ID,P_Title,P_Pic From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where P_ID>" & ThisID & " And P_ComID=" & ComInfo.ComID & " Order By P_ID").Tables(0)
                If Dt.Rows.Count = 0 Then
                    UpID = 0
                Else
                    UpID = Dt.Rows(0).Item("P_ID")
                    UpPic = Dt.Rows(0).Item("P_Pic")
                    UpTitle = Dt.Rows(0).Item("P_Title")
                End If
                Dt.Dispose()
                Dt = Nothing
            End If
        End Sub
        Public Sub GetDown()
            If DownID = -1 Then
                ' Mirror of GetUp: rows are sorted descending below ThisID, so with ids 3, 5 and 9
                ' and ThisID 5, DownID becomes 3.
                Dim Dt As DataTable = DbHelper.ExecuteDataset("Select Top 1 P_ID,P_Title,P_Pic From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where P_ID<" & ThisID & " And P_ComID=" & ComInfo.ComID & " Order By P_ID Desc").Tables(0)
                If Dt.Rows.Count = 0 Then
                    DownID = 0
                Else
                    DownID = Dt.Rows(0).Item("P_ID")
                    DownPic = Dt.Rows(0).Item("P_Pic")
                    DownTitle = Dt.Rows(0).Item("P_Title")
                End If
                Dt.Dispose()
                Dt = Nothing
            End If
        End Sub
    End Class
End Class
