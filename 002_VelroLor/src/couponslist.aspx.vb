' Renders a company's coupon list page from a stored template, listing only coupons whose stop
' date has not passed and, when Key is given, whose title contains it. Page_Load resolves the
' company and loads the CouponsList template. It splits the template on ∮ into head, title,
' keywords, body, sort rules, field list and page size, then builds a where clause, an order
' clause and a column list from them. These settings go into a nested Other object on the
' Template, and Other answers the list, count and paging labels while the head and body are
' written.
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration


Public Class _Company_CouponsList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Search text from the Key query value after YTGlobal.ReplaceTitle; when not empty it adds a
    ''' title filter to the where clause.
    ''' </summary>
    Dim Key As String
    Dim PageID As Integer

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The company comes from the ComID query value; a missing or zero value falls back to
        ' YTGlobal.DomainToComID.
        Dim ComID As Integer = YTGlobal.Strint(Request.QueryString("ComID"))
        If ComID = 0 Then
            ComID = YTGlobal.DomainToComID
        End If
        PageID = YTGlobal.Strint(Request.QueryString("Page"))
        ' A missing Page value or any page number below 1 is treated as page 1.
        If PageID < 1 Then PageID = 1
        Key = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        ComInfo.ComID = ComID
        ComInfo.LoadTemplate("CouponsList")
        ' The error text is copied into tmpstr before ComInfo.Clear is called, and the copy is
        ' what is shown.
        If ComInfo.Errstr <> "" Then
            Dim tmpstr As String = ComInfo.Errstr
            ComInfo.Clear()
            YTGlobal.ShowErr(tmpstr)
            Response.End()
        End If
        Dim TemplateArr() As String = Split(ComInfo.TemplateText, "∮")
        ' Indexes 0 to 6 are read below, so the template must split into at least seven parts.
        If UBound(TemplateArr) < 6 Then
            ComInfo.Clear()
            TemplateArr = Nothing
            YTGlobal.ShowErr("模板文件错误！")
        End If
        TemplateArr(5) = LCase(TemplateArr(5))
        ' An empty field list or "*" becomes id,title. Otherwise id is added if missing, and the
        ' commas around the list stop "pid" from counting as "id".
        If TemplateArr(5) = "" OrElse TemplateArr(5) = "*" Then
            TemplateArr(5) = "id,title"
        Else
            If InStr("," & TemplateArr(5) & ",", ",id,") = 0 Then
                TemplateArr(5) = TemplateArr(5) & ",id"
            End If
        End If
        ' Every column gets the C_ prefix, so "title,price" becomes "C_title,C_price,C_id";
        ' ProductList later strips the first two characters of each column name to form
        ' placeholders such as {@title@}.
        TemplateArr(5) = "C_" & Replace(TemplateArr(5), ",", ",C_")

        ' Page size comes from the s query value, then from template part 6, then 10, so it is
        ' never zero.
        Dim s As Integer = YTGlobal.Strint(Request.QueryString("s"))
        If s = 0 Then
            s = YTGlobal.Strint(TemplateArr(6))
            If s = 0 Then s = 10
        End If
        If ComID = 15 Then
            YTGlobal.WriteFile("1.txt", TemplateArr(6))
        End If
        ' Only this company's coupons whose C_StopDate is today or later are counted and listed.
        Dim WhereStr As String = "C_ComID=" & ComID & " And C_StopDate>='" & Today & "'"

        If Key <> "" Then WhereStr = WhereStr & " And C_Title Like '%" & Key & "%'"
        Dim OrderStr As String = "C_ID Desc"
        ' Each line of template part 4 is a rule of the form name:value:order. The first rule
        ' whose query value, read as an integer, equals its value supplies the order clause, so
        ' with ?sort=2 the line sort:2:C_Price desc gives C_Price desc. Lines that do not split
        ' into exactly three parts are skipped, and when no rule matches the order stays C_ID
        ' Desc.
        If TemplateArr(4) <> "" Then
            Dim sortArr() As String = Split(TemplateArr(4), Chr(13) & Chr(10))
            For i As Integer = 0 To UBound(sortArr)
                If sortArr(i) <> "" Then
                    Dim sArr() As String = Split(sortArr(i), ":")
                    If UBound(sArr) = 2 Then
                        If YTGlobal.Strint(Request.QueryString(sArr(0))) = YTGlobal.Strint(sArr(1)) Then
                            OrderStr = sArr(2)
                            Exit For
                        End If
                    End If
                    sArr = Nothing
                End If
            Next
            sortArr = Nothing
        End If
        ' Each comma-separated term is lower-cased and gets asc unless it already ends in asc or
        ' desc, so "C_Price,C_ID desc" becomes "Order By c_price asc,c_id desc"; doubled spaces
        ' are then collapsed in one pass.
        If OrderStr <> "" Then
            Dim Arr() As String = Split(LCase(OrderStr), ",")
            For i As Integer = 0 To UBound(Arr)
                If Right(Arr(i), 4) <> " asc" AndAlso Right(Arr(i), 5) <> " desc" Then Arr(i) &= " asc"
            Next
            OrderStr = Replace("Order By " & Join(Arr, ","), "  ", " ")
            Arr = Nothing
        End If
        Dim Head As String = TemplateArr(0)
        Dim HeadTitle As String = TemplateArr(1)
        Dim HeadKeyWords As String = TemplateArr(2)
        Dim Body As String = TemplateArr(3)
        ' One Other instance holds the query settings and stays attached to MyTemplate for both
        ' ShowTemplate calls, so head and body labels share its cached count.
        Dim MyTemplate As New Template
        MyTemplate.OtherLabelObject = New Other
        MyTemplate.OtherLabelObject.ReturnFields = TemplateArr(5)
        TemplateArr = Nothing
        MyTemplate.OtherLabelObject.WhereStr = WhereStr
        MyTemplate.OtherLabelObject.OrderStr = OrderStr
        MyTemplate.OtherLabelObject.PageSize = s
        MyTemplate.OtherLabelObject.CurrentPageIndex = PageID
        Response.Write(MyTemplate.ShowTemplate("", YTGlobal.Head(MyTemplate, Head, HeadTitle, HeadKeyWords)))
        Response.Write(MyTemplate.ShowTemplate("", Body))
        MyTemplate.OtherLabelObject = Nothing
        MyTemplate = Nothing
        ComInfo.Clear()
    End Sub

    ''' <summary>
    ''' Answers the list, count and paging labels for the coupon query; its public fields must be
    ''' set before any label is resolved.
    ''' </summary>
    Public Class Other

        Public PageSize As Integer
        Public CurrentPageIndex As Integer
        Public WhereStr As String
        Public ReturnFields As String
        Public OrderStr As String
        ''' <summary>
        ''' The value -1 means the count has not been run yet; PageCount stays 1 when no records
        ''' match.
        ''' </summary>
        Private RecordCount = -1
        Private PageCount = 1
        ''' <summary>
        ''' Runs the count query once and caches the result. With 23 records and PageSize 10, 23 Mod
        ''' 10 is 3, so PageCount is 23 \ 10 + 1 = 3; with 20 records it is exactly 2.
        ''' </summary>
        Sub ExeCount()
            If RecordCount = -1 Then
                RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] Where " & WhereStr))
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
        ''' Argument splits into the text returned when nothing is found and a row template. When
        ''' Argument starts with my_, the second part is instead a label name loaded through
        ''' YTGlobal.LoadLabel. This method relies on ExeCount having set RecordCount, which
        ''' OtherLabel does before calling it.
        ''' </summary>
        Function ProductList(ByVal Argument As String) As String
            Dim Arr() As String = YTGlobal.SplitArgument(Argument, 1)
            Dim NothingStr As String = Arr(0)
            If RecordCount = 0 Then
                Arr = Nothing
                Return NothingStr
            End If
            Dim ModeStr As String
            If Left(Argument, 3) = "my_" Then
                ModeStr = YTGlobal.LoadLabel(Arr(1))
            Else
                ModeStr = Arr(1)
            End If
            Arr = Nothing
            If ModeStr = "" Then
                Return Chr(-24144) & ModeStr & Chr(-24143) & "标签不存在或非法!"
            End If
            Dim strTmp As String
            Dim dr As SqlDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, _
                                    "YT_Page", _
                                    New SqlParameter("@Fieldstr", ReturnFields), _
                                    New SqlParameter("@tblName", ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons"), _
                                    New SqlParameter("@Where", WhereStr), _
                                    New SqlParameter("@Orderby", OrderStr), _
                                    New SqlParameter("@pageSize", PageSize), _
                                    New SqlParameter("@page", CurrentPageIndex), _
                                    New SqlParameter("@Counts", RecordCount))
            ' Each row copies the row template and replaces one placeholder per column, named by
            ' the lower-cased column name without its first two characters, so C_Title fills
            ' {@title@}; database nulls become empty text.
            If dr.HasRows Then
                Dim sb As New StringBuilder
                While dr.Read
                    strTmp = ModeStr
                    For i As Integer = 0 To dr.FieldCount - 1
                        strTmp = Replace(strTmp, "{@" & Mid(LCase(dr.GetName(i)), 3) & "@}", dr.Item(i).ToString())
                    Next
                    sb.Append(strTmp)
                End While
                ProductList = sb.ToString
                sb = Nothing
            Else
                ProductList = NothingStr
            End If
            dr.Close()
        End Function
        '其他标签...
        Public Function OtherLabel(ByVal L As String, ByVal A As String) As String
            ' Label names match regardless of case; each known label runs ExeCount first, and an
            ' unknown label returns its own name.
            Select Case LCase(L)
                Case "listpagecycle"
                    ExeCount()
                    Return ProductList(A)
                Case "counts"
                    ExeCount()
                    Return RecordCount
                Case "nextpage"
                    ExeCount()
                    ' The nextpage argument gives two integers and a text part, which are passed
                    ' to YTGlobal.NextPage together with the counts and the current page.
                    Dim Arr() As String = YTGlobal.SplitArgument(A, 2)
                    OtherLabel = YTGlobal.NextPage(RecordCount, PageSize, CurrentPageIndex, PageCount, YTGlobal.Strint(Arr(0)), YTGlobal.Strint(Arr(1)), Arr(2))
                    Arr = Nothing
                Case Else
                    Return L
            End Select
        End Function

    End Class
End Class
