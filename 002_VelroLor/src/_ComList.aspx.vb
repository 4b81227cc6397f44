Imports System.Data.SqlClient
Imports System.Text
Imports System.Configuration.ConfigurationManager
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class _ComList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Category fields are passed to YTGlobal.GetCID, and industry fields are passed to
    ''' YTGlobal.CheckIID along with the IID query value. Both sets are copied onto the Template
    ''' before rendering.
    ''' </summary>
    Dim CID As Integer, CPath As String = "", CPID As Integer, CName As String = "", CRootID As Integer
    Dim IID As Integer, IPath As String = "", IPID As Integer, IName As String = "", IRootID As Integer

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim TemplateSplit() As String, KW_S As String = ""
        Dim z1 As String, z2 As String, z3 As String, z4 As String
        Dim ylarr()
        Dim ParentArr() As String, ChildArr() As String, ScheduleField As String
        Dim CurrentPageNum As Integer, OrderStr As String
        Dim i As Integer, p() As String, z5 As String, j As Integer, A() As String, r As Integer
        IID = YTGlobal.Strint(Request.QueryString("IID"))
        YTGlobal.GetCID(CID, CPath, CPID, CName, CRootID)
        YTGlobal.CheckIID(IID, IPath, IPID, IName, IRootID)
        If Not IsNothing(Request.QueryString("Key")) Then KW_S = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        CurrentPageNum = YTGlobal.Strint(Request.QueryString("Page"))
        ' A missing, zero or negative Page value becomes page 1, so the paging procedure never
        ' gets a page below 1.
        If CurrentPageNum < 1 Then CurrentPageNum = 1

        ' The default company template is the node with t_default='1' and t_type='1' in the cached
        ' template list. Its t_folder attribute names the folder under Resource/ComStyle that
        ' holds ComList.HTML.
        Dim T As Xml.XmlNode = YTGlobal.LoadCacheList("template").DocumentElement.SelectSingleNode("template[@t_default='1' and @t_type='1']")
        If T Is Nothing Then YTGlobal.ShowErr("未设置默认模板！")
        ' The file is split on "∮" into sections: 0 header, 1 table, 2 footer, 3 loop body, 4
        ' filter rules, 5 sort rules, 6 returned fields, 7 default page size.
        TemplateSplit = Split(YTGlobal.ReadFile("Resource/ComStyle/" & T.Attributes("t_folder").Value & "/ComList.HTML"), "∮")
        T = Nothing
        ' A UBound below 7 means fewer than eight sections, and section 7 is read below.
        If UBound(TemplateSplit) < 7 Then
            TemplateSplit = Nothing
            YTGlobal.ShowErr("模板文件错误！")
        End If
        ' An empty or "*" field list falls back to u_id,u_comname, the fields handed to the paging
        ' procedure as @Fieldstr.
        If TemplateSplit(6) = "" OrElse TemplateSplit(6) = "*" Then TemplateSplit(6) = "u_id,u_comname"

        Dim ComListPageSize As Integer
        ' Page size comes first from the "s" query value, then from template section 7, then
        ' defaults to 10. For example, with no s and section 7 "20" the size is 20; if both give 0
        ' it is 10.
        ComListPageSize = YTGlobal.Strint(Request.QueryString("s")) '标签数量
        If ComListPageSize = 0 Then
            ComListPageSize = YTGlobal.Strint(TemplateSplit(7))
            If ComListPageSize = 0 Then ComListPageSize = 10
        End If

        ' Only companies with U_ComMark=2 are listed. Industry and city filters match every path
        ' starting with the selected path, so child nodes are included.
        Dim WhereStr As String = "U_ComMark=2"
        If IID > 0 Then WhereStr = WhereStr & " And U_ComIndustryPath Like '" & IPath & "%'"

        If CID > 0 Then
            WhereStr = WhereStr & " And U_ComCityPath Like '" & CPath & "%'"
        End If

        ' Quotes in the keyword are doubled before it is placed inside the Like pattern.
        If KW_S <> "" Then WhereStr = WhereStr & " And U_ComName Like '%" & Replace(KW_S, "'", "''") & "%'" '关键字
        ' Each non-empty line of section 4 must split on ":" into exactly three parts,
        ' "param:type:clause". The query value named by param is read and normalised by type, and
        ' a non-empty result replaces {@value@} in the clause, which is then appended with And.
        ' For example, "area:3:U_Area={@value@}" with ?area=5 adds " And U_Area=5".
        If TemplateSplit(4) <> "" Then
            ylarr = Split(TemplateSplit(4), vbCrLf)
            For i = 0 To UBound(ylarr)
                If ylarr(i) <> "" Then
                    p = Split(ylarr(i), ":")
                    If UBound(p) = 2 AndAlso p(0) <> "" Then
                        z1 = YTGlobal.ReplaceTitle(Request.QueryString(p(0)))
                        z5 = p(1)
                        ' Type 3 stores the integer from Strint as text, so the result is never
                        ' empty and its clause is always appended. Type 2 keeps only values IsDate
                        ' accepts. Any unlisted type keeps the value only when Strint gives a
                        ' non-zero number.
                        If z5 = "3" Then '数字
                            z1 = YTGlobal.Strint(z1)
                        ElseIf z5 = "2" Then  '日期
                            If Not IsDate(z1) Then z1 = ""
                        ElseIf z5 = "1" Then
                            z1 = YTGlobal.ReplaceTitle(z1)
                        Else
                            If YTGlobal.Strint(z1) = 0 Then z1 = ""
                        End If

                        If z1 <> "" Then
                            If p(2) <> "" Then WhereStr = WhereStr & " And " & Replace(p(2), "{@value@}", Replace(z1, "'", "''"))
                        End If
                    End If
                End If
            Next
        End If

        j = 0
        ' This default order applies unless a sort rule matches.
        OrderStr = "U_ComTJ Desc,U_ComRegDate Desc,U_ID Desc"
        ' Section 5 lines are "param:value:order". The first line whose query param, as an
        ' integer, equals value supplies the order and stops the search; for example,
        ' "o:2:U_ComRegDate Desc" with ?o=2.
        If TemplateSplit(5) <> "" Then
            ylarr = Split(TemplateSplit(5), vbCrLf)
            For i = 0 To UBound(ylarr)
                If ylarr(i) <> "" Then
                    A = Split(ylarr(i), ":")
                    If UBound(A) = 2 Then
                        If YTGlobal.Strint(Request.QueryString(A(0))) = YTGlobal.Strint(A(1)) Then
                            OrderStr = A(2)
                            Exit For
                        End If
                    End If
                End If
            Next
        End If
        ' The order is lower-cased, and each comma-separated term without a trailing " asc" or "
        ' desc" gets " asc". For example, "U_ID,U_ComTJ Desc" becomes "Order By u_id asc,u_comtj
        ' desc". Double spaces are then collapsed.
        If OrderStr <> "" Then
            ChildArr = Split(LCase(OrderStr), ",")
            For i = 0 To UBound(ChildArr)
                If Right(ChildArr(i), 4) <> " asc" AndAlso Right(ChildArr(i), 5) <> " desc" Then ChildArr(i) = ChildArr(i) & " asc"
            Next
            OrderStr = Replace("Order By " & Join(ChildArr, ","), "  ", " ")
        End If

        ' The four markup sections are copied out here because TemplateSplit is released before
        ' rendering.
        Dim strheader As String = TemplateSplit(0), strtable As String = TemplateSplit(1)
        Dim strfooter As String = TemplateSplit(2), strloop As String = TemplateSplit(3)
        Dim Templates As New Template
        ' The Other instance carries the count and page query settings that the listpagecycle,
        ' counts and nextpage labels read through OtherLabel.
        Templates.OtherLabelObject = New Other
        Templates.OtherLabelObject.ReturnFields = TemplateSplit(6)
        Templates.OtherLabelObject.WhereStr = WhereStr
        Templates.OtherLabelObject.OrderStr = OrderStr
        Templates.OtherLabelObject.PageSize = ComListPageSize
        Templates.OtherLabelObject.CurrentPageIndex = CurrentPageNum
        TemplateSplit = Nothing
        Templates.CID = CID
        Templates.CPath = CPath
        Templates.CPID = CPID
        Templates.CName = CName
        Templates.CRootID = CRootID
        Templates.IID = IID
        Templates.IPath = IPath
        Templates.IPID = IPID
        Templates.IName = IName
        Templates.IRootID = IRootID

        ' YTGlobal.Head combines the header, table and footer into one rendered block, and the
        ' loop section is rendered and written separately after it.
        Response.Write(Templates.ShowTemplate("", YTGlobal.Head(Templates, strheader, strtable, strfooter)))
        Response.Write(Templates.ShowTemplate("", strloop))
        Templates.OtherLabelObject = Nothing
        Templates = Nothing
    End Sub
    ''' <summary>
    ''' Other holds one request's list query. The record count and page count are worked out once
    ''' and shared by every label that asks for them.
    ''' </summary>
    Public Class Other
        Public PageSize As Integer, CurrentPageIndex As Integer, WhereStr As String, ReturnFields As String, OrderStr As String
        ''' <summary>
        ''' RecordCount of -1 means the count has not run yet. PageCount stays 1 when there are no
        ''' records.
        ''' </summary>
        Private RecordCount = -1, PageCount = 1
        ''' <summary>
        ''' The count uses the same WhereStr as the page query, so totals and listed rows agree.
        ''' Later calls reuse the stored count.
        ''' </summary>
        Public Sub ExeCount()
            If RecordCount = -1 Then
                RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(U_ID) From [" & AppSettings("TablePrefix") & "User] Where " & WhereStr))
                If RecordCount > 0 Then
                    ' PageCount is the rounded-up quotient: 25 records at 10 per page gives 25 \
                    ' 10 + 1 = 3 pages, and 20 records gives exactly 2.
                    If RecordCount Mod PageSize = 0 Then
                        PageCount = RecordCount \ PageSize
                    Else
                        PageCount = (RecordCount \ PageSize) + 1
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Argument part 0 is the fallback text and part 1 the row template. When Argument starts
        ''' with "my_", part 1 is instead a saved label name loaded through YTGlobal.LoadLabel.
        ''' </summary>
        Public Function ListPageCycle(ByVal Argument As String) As String
            Dim arrParam() As String = YTGlobal.SplitArgument(Argument, 1), dr As SqlDataReader, strTemp As String, strReplace As String
            Dim L As String = arrParam(0)
            ' This test depends on ExeCount having run first, which OtherLabel does. Otherwise
            ' RecordCount is still -1 and the query runs.
            If RecordCount = 0 Then
                arrParam = Nothing
                Return L
            End If
            If Left(Argument, 3) = "my_" Then
                strTemp = YTGlobal.LoadLabel(arrParam(1))
            Else
                strTemp = arrParam(1)
            End If
            arrParam = Nothing
            If strTemp = "" Then
                strReplace = Chr(-24144) & strTemp & Chr(-24143) & "标签不存在或非法!"
            Else
                ' The YT_Page stored procedure receives the filter, order, fields, page settings
                ' and the precomputed count, so it does not need to count again.
                Dim parm As SqlParameter() = { _
                           New SqlParameter("@Fieldstr", ReturnFields), _
                           New SqlParameter("@tblName", AppSettings("TablePrefix") & "User"), _
                           New SqlParameter("@Where", WhereStr), _
                           New SqlParameter("@Orderby", OrderStr), _
                           New SqlParameter("@pageSize", PageSize), _
                           New SqlParameter("@page", CurrentPageIndex), _
                           New SqlParameter("@Counts", RecordCount)}
                dr = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", parm)
                If dr.HasRows Then
                    Dim sb As New StringBuilder, L1 As String, i As Integer
                    ' Each row gets a fresh copy of the row template, and every column value
                    ' replaces its placeholder.
                    Do While dr.Read
                        L1 = strTemp
                        For i = 0 To dr.FieldCount - 1
                            ' Column names are lower-cased, so placeholders must be written
                            ' lower-case, such as {@u_comname@}.
                            L1 = Replace(L1, "{@" & LCase(dr.GetName(i)) & "@}", dr.Item(i).ToString)
                        Next
                        sb.Append(L1)
                    Loop
                    strReplace = sb.ToString
                    sb = Nothing
                Else
                    ' If the requested page returns no rows, for example a page beyond the last,
                    ' the fallback text is shown.
                    strReplace = L
                End If
                dr.Close()
            End If
            Return strReplace
        End Function
        ''' <summary>
        ''' Label names are matched without regard to case. An unknown label returns its own name
        ''' unchanged, and counts returns the integer total converted to text.
        ''' </summary>
        Public Function OtherLabel(ByVal L As String, ByVal A As String) As String
            Select Case LCase(L)
                Case "listpagecycle"
                    ExeCount()
                    Return ListPageCycle(A)
                Case "counts"
                    ExeCount()
                    Return RecordCount
                Case "nextpage"
                    ExeCount()
                    ' The nextpage argument splits into two integer settings and one text setting,
                    ' passed to YTGlobal.NextPage along with the paging state.
                    Dim ARGS() As String = YTGlobal.SplitArgument(A, 2)
                    Return YTGlobal.NextPage(RecordCount, PageSize, CurrentPageIndex, PageCount, YTGlobal.Strint(ARGS(0)), YTGlobal.Strint(ARGS(1)), ARGS(2))
                Case Else
                    Return L
            End Select
        End Function
    End Class
End Class
