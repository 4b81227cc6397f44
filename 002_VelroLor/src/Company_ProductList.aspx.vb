Imports System.Configuration
Imports VelroLor.Comm

Public Class _Company_ProductList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Search text from the Key parameter after ReplaceTitle; it stays Nothing when absent, and
    ''' VB's Key &lt;&gt; "" test treats Nothing as empty.
    ''' </summary>
    Private Key As String
    Private PageID As Integer
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Dim ComID As Integer = YTGlobal.Strint(Request.QueryString("ComID"))
        Dim Skin, NowData, PageSql, Fsql, CFP, Head, Foot As String, TA() As String
        Dim P_Num, TID, TPID, TRootID As Integer
        Dim TPath As String = ""
        Dim TName As String = ""
        Dim Template_List As Template
        TID = YTGlobal.Strint(Request.QueryString("TID"))
        YTGlobal.CheckPID(ComID, TID, TPath, TPID, TName, TRootID, 0)
        If IsNothing(Request.QueryString("Key")) = False Then
            Key = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        End If
        PageID = YTGlobal.Strint(Request.QueryString("Page"))
        If PageID < 1 Then
            PageID = 1
        End If
        '--------------
        If ComID = 0 Then
            ComID = YTGlobal.DomainToComID()
        End If
        VelroLor.Comm.ComInfo.ComID = ComID
        VelroLor.Comm.ComInfo.LoadTemplate("ProductList")
        If VelroLor.Comm.ComInfo.Errstr <> "" Then
            Skin = VelroLor.Comm.ComInfo.Errstr
            VelroLor.Comm.ComInfo.Clear()
            VelroLor.Comm.YTGlobal.ShowErr(Skin)
            Response.End()
        End If
        ' Segments: 0 head, 1 current-data block, 2 CFP, 3 foot, 4 sort rules, 5 field list, 6
        ' page size, so at least seven are required.
        TA = Split(VelroLor.Comm.ComInfo.TemplateText, "∮")
        If UBound(TA) < 6 Then
            VelroLor.Comm.ComInfo.Clear()
            TA = Nothing
            YTGlobal.ShowErr("模板文件错误！")
        End If
        ' Same normalization as the photo list but defaulting to "id,name": "*" becomes
        ' "p_id,p_name", and "name,price" becomes "p_name,p_price,p_id".
        TA(5) = LCase(TA(5))
        If TA(5) = "" OrElse TA(5) = "*" Then
            TA(5) = "id,name"
        ElseIf InStr("," & TA(5) & ",", ",id,") = 0 Then
            TA(5) = TA(5) & ",id"
        End If
        TA(5) = "p_" & Replace(TA(5), ",", ",p_")
        ' Page size from query parameter s, else template segment 6, else 10.
        P_Num = YTGlobal.Strint(Request.QueryString("s"))
        If P_Num = 0 Then
            P_Num = YTGlobal.Strint(TA(6))
            If P_Num = 0 Then
                P_Num = 10
            End If
        End If
        Fsql = "P_ComID=" & ComID
        If TID > 0 Then
            Fsql = Fsql & " And P_ComCategoryPath Like '" & TPath & "%'"
        End If
        If Key <> "" Then
            ' The key may match anywhere in P_Name; doubling single quotes keeps a quote typed in
            ' the search inside the SQL string literal.
            Fsql = Fsql & " And P_Name Like '%" & Replace(Key, "'", "''") & "%'"
        End If
        ' Default order used when no sort rule matches; the "Order By" prefix is added further
        ' down.
        PageSql = "P_ID Desc"
        Dim Tsort(), TsortFields() As String
        ' Sort rules are one per line as "param:value:order": with line "o:2:P_Price" and query
        ' o=2, PageSql becomes "P_Price". The first matching line wins, and lines that do not
        ' split into exactly three parts are skipped, so an order containing a colon never
        ' applies.
        If TA(4) <> "" Then
            Tsort = Split(TA(4), vbCrLf)
            For i As Integer = 0 To UBound(Tsort)
                If Tsort(i) <> "" Then
                    TsortFields = Split(Tsort(i), ":")
                    If UBound(TsortFields) = 2 Then
                        If YTGlobal.Strint(Request.QueryString(TsortFields(0))) = YTGlobal.Strint(TsortFields(1)) Then
                            PageSql = TsortFields(2)
                            Exit For
                        End If
                    End If
                    TsortFields = Nothing
                End If
            Next
            Tsort = Nothing
        End If
        ' A matched rule with an empty order part leaves PageSql empty, and then no Order By
        ' clause is built.
        If PageSql <> "" Then
            ' The clause is lowercased and every comma-separated term without a direction gets "
            ' asc": "P_Price" becomes "p_price asc", while the default "p_id desc" is kept. After
            ' "Order By " is prefixed, double spaces become single.
            TsortFields = Split(LCase(PageSql), ",")
            For i As Integer = 0 To UBound(TsortFields)
                If Right(TsortFields(i), 4) <> " asc" AndAlso Right(TsortFields(i), 5) <> " desc" Then
                    TsortFields(i) = TsortFields(i) & " asc"
                End If
            Next
            PageSql = Replace("Order By " & Join(TsortFields, ","), "  ", " ")
            TsortFields = Nothing
        End If
        Head = TA(0)
        NowData = TA(1)
        CFP = TA(2)
        Foot = TA(3)
        Template_List = New Template
        Template_List.TID = TID
        Template_List.TPath = TPath
        Template_List.TPID = TPID
        Template_List.TName = TName
        Template_List.TRootID = TRootID
        Template_List.OtherLabelObject = New Other
        Template_List.OtherLabelObject.ReturnFields = TA(5)
        TA = Nothing
        Template_List.OtherLabelObject.WhereStr = Fsql
        Template_List.OtherLabelObject.OrderStr = PageSql
        Template_List.OtherLabelObject.PageSize = P_Num
        Template_List.OtherLabelObject.CurrentPageIndex = PageID
        Response.Write(Template_List.ShowTemplate("", YTGlobal.Head(Template_List, Head, NowData, CFP)))
        Response.Write(Template_List.ShowTemplate("", Foot))
        Template_List.OtherLabelObject = Nothing
        Template_List = Nothing
        VelroLor.Comm.ComInfo.Clear()
    End Sub
    ''' <summary>
    ''' Same handler as the photo list, but on the ComProduct table, and its filter may also carry
    ''' the Key search.
    ''' </summary>
    Public Class Other
        Public PageSize As Integer
        Public CurrentPageIndex As Integer
        Public WhereStr, ReturnFields, OrderStr As String
        ''' <summary>
        ''' -1 marks "not counted yet", so the count query runs once per instance; PageCount stays 1
        ''' for zero rows.
        ''' </summary>
        Private RecordCount As Object = -1
        Private PageCount As Object = 1
        Public Sub ExeCount()
            If RecordCount = -1 Then
                RecordCount = Convert.ToInt32(Data.DbHelper.ExecuteScalar(CommandType.Text, "Select Count(P_ID) From [" + ConfigurationManager.AppSettings("TablePrefix") + "ComProduct] Where " + WhereStr))
                If RecordCount > 0 Then
                    ' Example: 7 rows at 3 per page gives 7 Mod 3 = 1, so 7 \ 3 + 1 = 3 pages.
                    If RecordCount Mod PageSize = 0 Then
                        PageCount = RecordCount \ PageSize
                    Else
                        PageCount = RecordCount \ PageSize + 1
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Part 0 of Argument is the no-data text, and part 1 is the row body, or the label name to
        ''' load when Argument starts with "my_".
        ''' </summary>
        Public Function ProductList(ByVal Argument As String) As String
            Dim CalArg() As String = YTGlobal.SplitArgument(Argument, 1)
            Dim NoDataLabelContent, ListContent As String
            Dim dr As SqlClient.SqlDataReader
            Dim sb As System.Text.StringBuilder
            Dim OneStr As String
            Dim i As Integer
            NoDataLabelContent = CalArg(0)
            ' Valid only after ExeCount; OtherLabel always calls it before this method.
            If RecordCount = 0 Then
                CalArg = Nothing
                Return NoDataLabelContent
            End If
            If Left(Argument, 3) = "my_" Then
                ListContent = YTGlobal.LoadLabel(CalArg(1))
            Else
                ListContent = CalArg(1)
            End If
            CalArg = Nothing
            If ListContent = "" Then
                Return Chr(-24144) & ListContent & Chr(-24143) & "标签不存在或非法!"
            End If
            ' Besides filter, order and page values, YT_Page receives the count already computed
            ' by ExeCount.
            dr = Data.DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlClient.SqlParameter("@Fieldstr", ReturnFields), New SqlClient.SqlParameter("@tblName", ConfigurationManager.AppSettings("TablePrefix") + "ComProduct"), New SqlClient.SqlParameter("@Where", WhereStr), New SqlClient.SqlParameter("@Orderby", OrderStr), New SqlClient.SqlParameter("@pageSize", PageSize), New SqlClient.SqlParameter("@page", CurrentPageIndex), New SqlClient.SqlParameter("@Counts", RecordCount))
            If dr.HasRows = True Then
                sb = New System.Text.StringBuilder
                While dr.Read()
                    OneStr = ListContent
                    ' Column P_Name fills "{@name@}"; only fields in ReturnFields come back, so
                    ' placeholders for other fields stay in the output untouched.
                    For i = 0 To dr.FieldCount - 1
                        OneStr = Replace(OneStr, "{@" + Mid(LCase(dr.GetName(i)), 3) + "@}", dr(i).ToString())
                    Next
                    sb.Append(OneStr)
                End While
                ListContent = sb.ToString()
                sb = Nothing
            Else
                ' Reached when the requested page lies past the last one although rows exist
                ' overall.
                ListContent = NoDataLabelContent
            End If
            dr.Close()
            Return ListContent
        End Function
        ''' <summary>
        ''' Labels are matched in lowercase; listpagecycle, counts and nextpage all count first, and
        ''' any other label is returned unchanged.
        ''' </summary>
        Public Function OtherLabel(ByVal L As String, ByVal A As String) As String
            Dim CalArg() As String
            Select Case LCase(L)
                Case "listpagecycle"
                    ExeCount()
                    Return ProductList(A)
                Case "counts"
                    ExeCount()
                    Return RecordCount
                Case "nextpage"
                    ExeCount()
                    ' Three argument parts: the first two are read as integers by Strint and the
                    ' third is passed as text to NextPage.
                    CalArg = YTGlobal.SplitArgument(A, 2)
                    OtherLabel = YTGlobal.NextPage(RecordCount, PageSize, CurrentPageIndex, PageCount, YTGlobal.Strint(CalArg(0)), YTGlobal.Strint(CalArg(1)), CalArg(2))
                    CalArg = Nothing
                Case Else
                    Return L
            End Select
        End Function
    End Class
End Class
