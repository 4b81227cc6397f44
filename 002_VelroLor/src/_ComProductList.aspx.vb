' Renders a paged list of company products filtered by a city path, a product category path and a
' keyword. Page_Load resolves those filters and the page number, loads ComProductList.HTML from
' the default template folder, builds a WHERE fragment and an ORDER BY clause, and passes them
' with the page size to a nested Other object attached to the Template. The header and body
' sections are then rendered through ShowTemplate. Other counts matching rows once through
' ExeCount; listpagecycle then fetches the current page through the YT_Page stored procedure and
' fills a row template for each record.
Imports System.Data.SqlClient
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class _ComProductList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The C fields describe the category matched against U_ComCityPath, the T fields the one
    ''' matched against P_CategoryPath; both sets are copied onto the Template.
    ''' </summary>
    Dim CID, CPID, CRootID As Integer
    Dim CPath, CName As String
    Dim TID, TPID, TRootID As Integer
    Dim TPath, TName As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim SQLstr, Key As String, ListTemplate(), KeyTemplate, OrderStr, KeyOrder(), OrderSplit() As String
        Dim PageSize, Page, I As Integer, xmlTemp As Xml.XmlNode
        Dim HeadStr1, HeadStr2, HeadStr3, BodyTemplate As String
        Dim TemPageTemplates As Template
        Key = ""
        CPath = ""
        CName = ""
        TPath = ""
        TName = ""
        Call YTGlobal.GetCID(CID, CPath, CPID, CName, CRootID)
        TID = YTGlobal.Strint(Request.QueryString("TID"))
        Call YTGlobal.CheckPID(TID, TPath, TPID, TName, TRootID)
        If Not IsNothing(Request.QueryString("Key")) Then
            Key = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        End If
        Page = YTGlobal.Strint(Request.QueryString("Page"))
        ' A missing or non-positive page number becomes 1.
        If Page < 1 Then Page = 1
        '调用模板
        xmlTemp = YTGlobal.LoadCacheList("template").DocumentElement.SelectSingleNode("template[@t_default='1' and @t_type='1']")
        If xmlTemp Is Nothing Then
            YTGlobal.ShowErr("未设置默认模板！")
        End If
        ListTemplate = Split(YTGlobal.ReadFile("Resource/ComStyle/" & xmlTemp.Attributes("t_folder").Value & "/ComProductList.HTML"), "∮")
        xmlTemp = Nothing
        ' Sections: 0–2 header strings, 3 body, 4 sort rules, 5 returned fields, 6 default page
        ' size, so fewer than seven parts cannot be used.
        If UBound(ListTemplate) < 6 Then
            ListTemplate = Nothing
            YTGlobal.ShowErr("模板文件错误！")
        End If
        ' An empty or "*" field list becomes a fixed list of user and product columns.
        If ListTemplate(5) = "" OrElse ListTemplate(5) = "*" Then ListTemplate(5) = "u_id,u_comname,u_comdomain,u_comdomainstopdate,u_comdomainmark,p_id,p_name,p_previewpic,p_price,p_tj"

        ' Page size comes from query string s, else section 6, else 10; with no s and section 6
        ' "20" it is 20.
        PageSize = YTGlobal.Strint(Request.QueryString("s"))
        If PageSize = 0 Then
            PageSize = YTGlobal.Strint(ListTemplate(6))
            If PageSize = 0 Then PageSize = 10
        End If

        ' The base condition joins products to their owning user, limited to U_ComMark=2. The path
        ' filters are prefix matches, so a parent path also matches its descendants. Quotes in the
        ' keyword are doubled.
        SQLstr = "P_ComID=U_ID And U_ComMark=2"
        If CID > 0 Then SQLstr = SQLstr & " And U_ComCityPath Like '" & CPath & "%'"
        If TID > 0 Then SQLstr = SQLstr & " And P_CategoryPath Like '" & TPath & "%'"
        If Key <> "" Then SQLstr = SQLstr & " And P_Name Like '%" & Replace(Key, "'", "''") & "%'"

        '如果有GET排序(url中传入的排序) 则进行url中的排序

        OrderStr = "P_Tj Desc,P_ID Desc"
        ' Each line of section 4 reads "param:value:order". The first line whose query-string
        ' parameter equals value as an integer supplies the order: "o:2:P_Price Desc" with ?o=2
        ' gives P_Price Desc. Lines that don't have exactly three parts are skipped.
        If ListTemplate(4) <> "" Then
            KeyOrder = Split(ListTemplate(4), vbCrLf)
            For Each KeyTemplate In KeyOrder
                If KeyTemplate <> "" Then
                    OrderSplit = Split(KeyTemplate, ":")
                    If UBound(OrderSplit) = 2 AndAlso YTGlobal.Strint(Request.QueryString(OrderSplit(0))) = YTGlobal.Strint(OrderSplit(1)) Then
                        OrderStr = OrderSplit(2)
                        Exit For
                    End If
                    OrderSplit = Nothing
                End If
            Next
            KeyOrder = Nothing
        End If
        ' Each comma part is lowercased and given " asc" when it has no direction, and double
        ' spaces are collapsed: "P_Tj Desc,P_ID" becomes "Order By p_tj desc,p_id asc".
        If OrderStr <> "" Then
            OrderSplit = Split(LCase(OrderStr), ",")
            For I = 0 To UBound(OrderSplit)
                If Right(OrderSplit(I), 4) <> " asc" AndAlso Right(OrderSplit(I), 5) <> " desc" Then
                    OrderSplit(I) &= " asc"
                End If
            Next
            OrderStr = Replace("Order By " & Join(OrderSplit, ","), "  ", " ")
        End If

        HeadStr1 = ListTemplate(0)
        HeadStr2 = ListTemplate(1)
        HeadStr3 = ListTemplate(2)
        BodyTemplate = ListTemplate(3)

        TemPageTemplates = New Template
        TemPageTemplates.OtherLabelObject = New Other
        TemPageTemplates.OtherLabelObject.ReturnFields = ListTemplate(5)
        ListTemplate = Nothing
        TemPageTemplates.OtherLabelObject.WhereStr = SQLstr
        TemPageTemplates.OtherLabelObject.OrderStr = OrderStr
        TemPageTemplates.OtherLabelObject.PageSize = PageSize
        TemPageTemplates.OtherLabelObject.CurrentPageIndex = Page
        TemPageTemplates.CID = CID
        TemPageTemplates.CPath = CPath
        TemPageTemplates.CPID = CPID
        TemPageTemplates.CName = CName
        TemPageTemplates.CRootID = CRootID
        TemPageTemplates.TID = TID
        TemPageTemplates.TPath = TPath
        TemPageTemplates.TPID = TPID
        TemPageTemplates.TName = TName
        TemPageTemplates.TRootID = TRootID

        ' Header and body go through the same Template, so the label object's count is shared
        ' between them.
        Response.Write(TemPageTemplates.ShowTemplate("", YTGlobal.Head(TemPageTemplates, HeadStr1, HeadStr2, HeadStr3)))
        Response.Write(TemPageTemplates.ShowTemplate("", BodyTemplate))
        TemPageTemplates.OtherLabelObject = Nothing
        TemPageTemplates = Nothing
    End Sub

    Public Class Other
        Public PageSize, CurrentPageIndex As Integer, WhereStr, ReturnFields, OrderStr As String
        ''' <summary>
        ''' RecordCount -1 means not yet counted; PageCount stays 1 when nothing matches.
        ''' </summary>
        Private RecordCount = -1, PageCount = 1
        ''' <summary>
        ''' Counts once per instance. 25 rows with PageSize 10 leave remainder 5, so PageCount = 2 +
        ''' 1 = 3; 20 rows give 2.
        ''' </summary>
        Sub ExeCount()
            If RecordCount = -1 Then
                RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(P_ID) From " & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct," & ConfigurationManager.AppSettings("TablePrefix") & "User Where " & WhereStr))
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
        ''' Argument splits into Ut(0), the HTML for no rows, and Ut(1), the row template or, when
        ''' Argument starts with "my_", a label name loaded by LoadLabel. RecordCount must already
        ''' be set by ExeCount; when it is 0 the empty HTML is returned without querying.
        ''' </summary>
        Function ListPageCycle(ByVal Argument As String) As String
            Dim Ut(), LabelHTML, Strtmp, EmptyHTML As String, Lid As Integer, Dtr As SqlDataReader, A As Text.StringBuilder, v(6) As System.Data.Common.DbParameter
            Ut = YTGlobal.SplitArgument(Argument, 1)
            EmptyHTML = Ut(0)
            If RecordCount = 0 Then
                Ut = Nothing
                Return EmptyHTML
            End If
            If Left(Argument, 3) = "my_" Then
                LabelHTML = YTGlobal.LoadLabel(Ut(1))
            Else
                LabelHTML = Ut(1)
            End If
            Ut = Nothing
            If LabelHTML = "" Then
                ListPageCycle = Chr(-24144) & LabelHTML & Chr(-24143) & "标签不存在或非法!"
            Else
                ' YT_Page receives the field list, both table names, the filter, the order, the
                ' page size, the page index and the count already computed.
                v(0) = New SqlParameter("@Fieldstr", ReturnFields)
                v(1) = New SqlParameter("@tblName", ConfigurationManager.AppSettings("TablePrefix") & "ComProduct," & ConfigurationManager.AppSettings("TablePrefix") & "User")
                v(2) = New SqlParameter("@Where", WhereStr)
                v(3) = New SqlParameter("@Orderby", OrderStr)
                v(4) = New SqlParameter("@pageSize", PageSize)
                v(5) = New SqlParameter("@page", CurrentPageIndex)
                v(6) = New SqlParameter("@Counts", RecordCount)
                Dtr = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", v)
                If Dtr.HasRows = True Then
                    A = New Text.StringBuilder
                    Do While Dtr.Read
                        Strtmp = LabelHTML
                        ' Each column replaces {@name@} using its lowercased name, so a p_name
                        ' value "Lamp" fills {@p_name@}.
                        For Lid = 0 To Dtr.FieldCount - 1
                            Strtmp = Replace(Strtmp, "{@" & LCase(Dtr.GetName(Lid)) & "@}", Dtr.Item(Lid).ToString)
                        Next
                        A.Append(Strtmp)
                    Loop
                    ListPageCycle = A.ToString
                    A = Nothing
                Else
                    ListPageCycle = EmptyHTML
                End If
                Dtr.Close()
            End If
        End Function
        ''' <summary>
        ''' listpagecycle, counts and nextpage each call ExeCount first, so the count is ready
        ''' whichever label appears first; other label names are returned unchanged.
        ''' </summary>
        Function OtherLabel(ByVal L As String, ByVal A As String) As String
            Select Case LCase(L)
                Case "listpagecycle"
                    Call ExeCount()
                    OtherLabel = ListPageCycle(A)
                Case "counts"
                    Call ExeCount()
                    OtherLabel = RecordCount
                Case "nextpage"
                    Call ExeCount()
                    ' The nextpage argument splits into three parts: the first two are read as
                    ' integers and the third is passed as text to NextPage along with the paging
                    ' state.
                    Dim N() As String = YTGlobal.SplitArgument(A, 2)
                    OtherLabel = YTGlobal.NextPage(RecordCount, PageSize, CurrentPageIndex, PageCount, YTGlobal.Strint(N(0)), YTGlobal.Strint(N(1)), N(2))
                    N = Nothing
                Case Else : OtherLabel = L
            End Select
        End Function
    End Class
End Class
