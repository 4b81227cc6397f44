' Lists coupons one page at a time. Page_Load reads the category, an optional Key, the page number
' and the page size, then loads ComCouponsList.HTML from the default template folder and splits it
' on ∮. It builds a WHERE clause and an ORDER BY string and places them on a nested Other object
' attached to the Template. OtherLabel dispatches the listpagecycle, counts and nextpage labels,
' and each of them first runs ExeCount, which counts rows once and derives PageCount.
' ListPageCycle then fetches one page through the YT_Page stored procedure and fills the loop text
' per row.
Imports VelroLor.Comm
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data
Imports System.Configuration
Imports System.Text
Imports System.Xml

Partial Public Class _ComCouponsList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Filled by GetCID and copied onto the Template before rendering.
    ''' </summary>
    Private CID As Integer
    Private CPath As String = ""
    Private CPID As Integer
    Private CName As String = ""
    Private CRootID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Key As String = ""
        GetCID(CID, CPath, CPID, CName, CRootID)
        '取自定义查询Key
        If Not IsNothing(Request.QueryString("Key")) Then Key = ReplaceTitle(Request.QueryString("Key"))
        '取页码
        Dim PageIndex As Integer = Strint(Request.QueryString("Page")) : If PageIndex < 1 Then PageIndex = 1
        '取列表模板
        Dim ListXN As XmlNode = LoadCacheList("template").DocumentElement.SelectSingleNode("template[@t_default='1' and @t_type='1']")
        If ListXN Is Nothing Then ShowErr("未设置默认模板！")
        Dim strArray As String() = Split(ReadFile("Resource/ComStyle/" & ListXN.Attributes("t_folder").Value & "/ComCouponsList.HTML"), "∮")
        ListXN = Nothing
        ' Seven parts are required: 0–3 are the header, loop, footer and second footer, 4 holds
        ' the sort rules, 5 the field list and 6 the default page size.
        If UBound(strArray) < 6 Then
            strArray = Nothing
            ShowErr("模板文件错误！")
        End If
        ' An empty field list or "*" is replaced by this fixed column list.
        If strArray(5) = "" Or strArray(5) = "*" Then strArray(5) = "u_id,u_comname,u_comdomain,u_comdomainstopdate,u_comdomainmark,c_id,c_title,c_stopdate,c_popularity,c_tj"
        '取每页记录数
        Dim Size As Integer = Strint(Request.QueryString("s"))
        If Size = 0 Then
            Size = Strint(strArray(6))
            If Size = 0 Then Size = 10
        End If
        '设置查询Where语句
        Dim Where As String = "C_ComID=U_ID And U_ComMark=2 And C_StopDate>='" & Today & "'"

        ' Restricts the list to companies whose city path starts with the category path.
        If CID > 0 Then Where = Where + " And U_ComCityPath Like '" & CPath & "%'"

        ' Single quotes in Key are doubled inside the LIKE literal.
        If Key <> "" Then Where = Where + " And C_Title Like '%" & Replace(Key, "'", "''") & "%'"
        '自定义排序
        Dim Sort As String = "C_Tj Desc,C_ID Desc"
        ' Each non-empty line reads "param:value:sort". The first line whose query-string param
        ' equals value (both through Strint) sets the sort; for example, "o:2:C_Popularity Desc"
        ' applies when the URL has o=2.
        If strArray(4) <> "" Then '取Sort自定义排序设置
            Dim tempArray As String() = Split(strArray(4), vbCrLf)
            Dim i As Integer
            For i = 0 To UBound(tempArray)
                If tempArray(i) <> "" Then
                    Dim tempArray1 As String() = Split(tempArray(i), ":")
                    If UBound(tempArray1) = 2 Then
                        If Strint(Request.QueryString(tempArray1(0))) = Strint(tempArray1(1)) Then
                            Sort = tempArray1(2)
                            Exit For
                        End If
                    End If
                    tempArray1 = Nothing
                End If
            Next
            tempArray = Nothing
        End If
        Dim Order As String = ""
        If Sort <> "" Then
            Dim newOrder, tempArray1() As String, i As Integer
            ' Items are lowercased and given " asc" when they lack a direction; for example, "C_Tj
            ' Desc,C_ID" becomes "Order By c_tj desc,c_id asc".
            tempArray1 = Split(LCase(Sort), ",")
            For i = 0 To UBound(tempArray1)
                If Right(tempArray1(i), 4) <> " asc" And Right(tempArray1(i), 5) <> " desc" Then tempArray1(i) = tempArray1(i) & " asc"
            Next
            newOrder = Join(tempArray1, ",")
            Order = Replace("Order By " & newOrder, "  ", " ")
        End If
        '循环标签开始
        Dim HeaderObject As String = strArray(0)
        Dim LoopObjet As String = strArray(1)
        Dim FooterObject As String = strArray(2)
        Dim FooterObject2 As String = strArray(3)
        Dim t As New Template()
        t.OtherLabelObject = New [Other]()
        t.OtherLabelObject.ReturnFields = strArray(5)
        strArray = Nothing

        t.OtherLabelObject.WhereStr = Where
        t.OtherLabelObject.OrderStr = Order
        t.OtherLabelObject.PageSize = Size
        t.OtherLabelObject.CurrentPageIndex = PageIndex

        t.CID = CID
        t.CPath = CPath
        t.CPID = CPID
        t.CName = CName
        t.CRootID = CRootID


        ' Header, loop and footer go through Head and then ShowTemplate; the second footer is
        ' rendered on its own.
        Response.Write(t.ShowTemplate("", Head(t, HeaderObject, LoopObjet, FooterObject)))
        Response.Write(t.ShowTemplate("", FooterObject2))
        t.OtherLabelObject = Nothing
        t = Nothing
    End Sub
    ''' <summary>
    ''' Holds the paging query settings and answers the list labels for this page.
    ''' </summary>
    Public Class [Other]
 
        Public PageSize As Integer
        Public CurrentPageIndex As Integer
        Public WhereStr As String
        Public ReturnFields As String
        Public OrderStr As String
        ''' <summary>
        ''' Declared without a type; -1 means "not counted yet", and PageCount stays 1 when there
        ''' are no rows.
        ''' </summary>
        Private RecordCount = -1
        Private PageCount = 1
        Public Sub [ExeCount]()
            ' The count runs once per object. For example, 23 rows at a page size of 10 give 3
            ' pages, while 20 rows give 2.
            If Me.RecordCount = -1 Then
                RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons],[" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where " & WhereStr))
                If RecordCount > 0 Then
                    If RecordCount Mod PageSize = 0 Then
                        PageCount = RecordCount \ PageSize
                    Else
                        PageCount = RecordCount \ PageSize + 1
                    End If
                End If
            End If
        End Sub
        Public Function ListPageCycle(ByVal Argument As String) As String
            Dim Args As String() = SplitArgument(Argument, 1)
            Dim ListArgument As String
            Dim LoopObject As String = Args(0)

            ' With no records, the raw first argument is returned instead of any rows.
            If Me.RecordCount = 0 Then
                Args = Nothing
                Return LoopObject
            End If

            ' A "my_" prefix means the loop text is loaded through LoadLabel; an empty result
            ' returns an error text wrapping the label name.
            If Left(Args(1), 3) = "my_" Then
                ListArgument = LoadLabel(Args(1))
            Else
                ListArgument = Args(1)
            End If
            If ListArgument = "" Then
                Return Chr(-24144) & Args(1) & Chr(-24143) & "标签不存在或非法!"
            End If
            Args = Nothing
            Dim Rs As SqlClient.SqlDataReader

            Dim Para(6) As System.Data.Common.DbParameter
            Para(0) = New SqlClient.SqlParameter("@Fieldstr", Me.ReturnFields)
            Para(1) = New SqlClient.SqlParameter("@tblName", ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons," & ConfigurationManager.AppSettings("TablePrefix") & "User")
            Para(2) = New SqlClient.SqlParameter("@Where", Me.WhereStr)
            Para(3) = New SqlClient.SqlParameter("@Orderby", Me.OrderStr)
            Para(4) = New SqlClient.SqlParameter("@pageSize", Me.PageSize)
            Para(5) = New SqlClient.SqlParameter("@page", Me.CurrentPageIndex)
            ' Passes the count already computed by ExeCount.
            Para(6) = New SqlClient.SqlParameter("@Counts", Me.RecordCount)
            Rs = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", Para)
            If Rs.HasRows Then
                Dim TempStr As New StringBuilder(), LoopStr As String, i As Integer
                While Rs.Read()
                    LoopStr = ListArgument
                    For i = 0 To Rs.FieldCount - 1
                        ' Each column fills the placeholder "{@" + lowercase column name + "@}",
                        ' for example {@c_title@}.
                        LoopStr = Replace(LoopStr, "{@" & LCase(Rs.GetName(i)) & "@}", Rs(i).ToString())
                    Next
                    TempStr.Append(LoopStr)
                End While
                ListPageCycle = TempStr.ToString()
                TempStr = Nothing
            Else
                ListPageCycle = LoopObject
            End If
            ' The reader is closed after both the rows branch and the empty branch.
            Rs.Close()
        End Function
        Public Function OtherLabel(ByVal L As String, ByVal A As String) As String
            Select Case LCase(L)
                Case "listpagecycle"
                    '执行查询一行标签开始行的循环末行值
                    Call ExeCount()
                    OtherLabel = ListPageCycle(A)
                Case "counts"
                    Call ExeCount()
                    OtherLabel = RecordCount
                Case "nextpage"
                    Call ExeCount()
                    Dim strArray As String() = SplitArgument(A, 2)
                    ' The argument splits into three parts: the first two go through Strint and
                    ' the third is passed as text.
                    OtherLabel = NextPage(RecordCount, PageSize, CurrentPageIndex, PageCount, Strint(strArray(0)), Strint(strArray(1)), strArray(2))
                    strArray = Nothing
                Case Else
                    ' An unknown label name is returned unchanged.
                    OtherLabel = L
            End Select
        End Function
    End Class
End Class
