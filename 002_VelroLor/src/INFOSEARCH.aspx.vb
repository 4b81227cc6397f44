Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class _INFOSEARCH
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim cid, cpid, cRootID As Integer
        Dim CName As String = ""
        Dim CPath As String = ""
        GetCID(cid, CPath, cpid, CName, cRootID)

        Dim tid, tpid, tRootID As Integer
        Dim TName As String = ""
        Dim TPath As String = ""

        ' The TID query value goes through Strint, and CheckTID fills the category path, parent,
        ' name and root through its ByRef arguments, the same way GetCID fills the city values
        ' above.
        tid = Strint(Request.QueryString("TID"))

        CheckTID(tid, TPath, tpid, TName, tRootID)

        Dim SearchKey As String = ""
        If IsNothing(Request.QueryString("Key")) = False Then
            SearchKey = ReplaceTitle(Request.QueryString("Key"))
        End If

        Dim SearchTel As String = ""
        If IsNothing(Request.QueryString("Tel")) = False Then
            SearchTel = ReplaceTitle(Request.QueryString("Tel"))
        End If
        Dim page As Integer = Strint(Request.QueryString("Page"))
        If page < 1 Then page = 1
        Dim s As Integer
        Dim WhereStr As String
        Dim OrderStr As String
        Dim i As Integer
        Dim PageCount As Integer = 0
        Dim TemplateArray() As String
        Dim ZT As Template
        ZT = New Template
        ZT.CID = cid
        ZT.CPath = CPath
        ZT.CPID = cpid
        ZT.CName = CName
        ZT.CRootID = cRootID

        ZT.TID = tid
        ZT.TPath = TPath
        ZT.TPID = tpid
        ZT.TName = TName
        ZT.TRootID = tRootID

        ' The template is split on the ∮ separator into sections: 0 header, 1 left side, 2 footer,
        ' 3 list body, 4 sort rules, 5 return fields and 6 default page size.
        TemplateArray = Split(ZT.LoadTemplate("infosearch"), "∮")
        ' Indices up to 6 are read below, so at least seven sections are required.
        If UBound(TemplateArray) < 6 Then
            TemplateArray = Nothing
            ZT = Nothing
            ShowErr("模板文件错误！")
        End If

        If TemplateArray(3) = "" Then
            TemplateArray = Nothing
            ZT = Nothing
            ShowErr("未找到列表主体模板！")
        End If
        ' An empty field list, or a "*" field list, falls back to "id,title".
        If TemplateArray(5) = "" Or TemplateArray(5) = "*" Then
            TemplateArray(5) = "id,title"
        End If
        ' A comma is put in front before searching, so an "id" at the very start of the list is
        ' found too.
        If InStr("," & TemplateArray(5), ",id") = 0 Then TemplateArray(5) = TemplateArray(5) & ",id"
        Dim TArray() As String = Split(TemplateArray(5), ",")
        For i = 0 To UBound(TArray)
            ' Both sides are wrapped in commas, so only whole names match the allowed column list;
            ' for example, "tit" fails because ",tit," does not occur in the list.
            If InStr(",userid,id,cityid,citypath,categoryid,categorypath,title,startdate,stopdate,text,pic,pics,previewpic,mark,top,bidding,biddingstopdate,color,optional,rannum,realname,email,qq,tel,ip,popularity,adddate,int_1,int_2,int_3,int_4,int_5,int_6,int_7,int_8,int_9,int_10,int_11,int_12,int_13,int_14,int_15,str_1,str_2,str_3,str_4,str_5,str_6,str_7,str_8,str_9,str_10,str_11,str_12,str_13,str_14,str_15,numeric_1,numeric_2,numeric_3,numeric_4,numeric_5,longstr_1,longstr_2,pic_1,text_1,text_2,date_1,date_2,", "," & TArray(i) & ",") = 0 Then
                Dim errField = TArray(i)
                TemplateArray = Nothing
                TArray = Nothing
                ZT = Nothing
                ShowErr("返回字段(" & errField & ")错误！")
            End If
        Next
        TArray = Nothing

        ' Every field gets the column prefix, so "title,id" becomes "i_title,i_id".
        TemplateArray(5) = "i_" & Replace(TemplateArray(5), ",", ",i_")
        ' The page size comes from query value s first, then from template section 6, and finally
        ' defaults to 10.
        s = Strint(Request.QueryString("s"))
        If s = 0 Then
            s = Strint(TemplateArray(6))
            If s = 0 Then s = 10
        End If
        ' The base filter keeps only rows with I_Mark=1 whose stop date is today or later;
        ' Date.Today is turned into text using the server culture.
        WhereStr = "I_Mark=1 And I_StopDate>='" & Date.Today & "'"

        ' The category and city filters match on the path prefix, so entries in any descendant
        ' path are included as well.
        If tid > 0 Then
            WhereStr = WhereStr & " And I_CategoryPath Like '" & TPath & "%'"
        End If

        If cid > 0 Then
            WhereStr = WhereStr & " And I_CityPath Like '" & CPath & "%'"
        End If

        If SearchKey <> "" Then
            WhereStr = WhereStr & " And I_Title Like '%" & Replace(SearchKey, "'", "''") & "%'"
        End If

        If SearchTel <> "" Then
            WhereStr = WhereStr & " And I_Tel='" & Replace(SearchTel, "'", "''") & "'"
        End If

        ' The total count is taken under the same filter; it sets the page count and is also
        ' passed to the paging procedure.
        Dim ArticleRecordCount As Integer = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(I_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where " & WhereStr))

        OrderStr = "I_Top Desc,I_Bidding Desc,I_StartDate Desc,I_ID Desc"
        Dim PageCountNum As Integer = 1
        ' This is ceiling division: 25 records with s=10 gives 25\10=2, plus 1, so 3 pages. With
        ' no records, PageCountNum stays at 1 and the sort rules are skipped.
        If ArticleRecordCount > 0 Then
            If ArticleRecordCount Mod s = 0 Then
                PageCountNum = CInt(ArticleRecordCount \ s)
            Else
                PageCountNum = CInt(ArticleRecordCount \ s) + 1
            End If
            ' Section 4 holds one rule per line in the form "param:value:order". The first line
            ' whose query parameter equals its value replaces the default order, and lines without
            ' exactly three parts are ignored.
            If TemplateArray(4) <> "" Then
                Dim TitleArray As String() = Split(TemplateArray(4), vbCrLf)
                For i = 0 To Val(UBound(TitleArray))
                    If TitleArray(i) <> "" Then
                        Dim SortArray As String() = Split(TitleArray(i), ":")
                        If UBound(SortArray) = 2 Then
                            If Strint(Request.QueryString(SortArray(0))) = Strint(SortArray(1)) Then
                                OrderStr = SortArray(2)
                                Exit For
                            End If
                        End If
                        SortArray = Nothing
                    End If
                Next
                TitleArray = Nothing
            End If
        End If

        ' A Page value beyond the last page is clamped, so it shows the last page.
        If page > PageCountNum Then page = PageCountNum
        If OrderStr <> "" Then
            ' Each order term without an explicit direction gets " asc", so "I_Top Desc,I_ID"
            ' becomes "Order By i_top desc,i_id asc". Double spaces are then collapsed.
            Dim OrderArray As String() = Split(LCase(OrderStr), ",")
            Dim p As Integer
            For p = 0 To UBound(OrderArray)
                If Right(OrderArray(p), 4) <> " asc" AndAlso Right(OrderArray(p), 5) <> " desc" Then OrderArray(p) &= " asc"
            Next
            OrderStr = Replace("Order By " & Join(OrderArray, ","), "  ", " ")

        End If

        Dim header As String = TemplateArray(0)
        Dim leftside As String = TemplateArray(1)
        Dim footer As String = TemplateArray(2)
        Dim InfoList As String = TemplateArray(3)
        ' Paging state is stored on an Other instance attached to the template before the two
        ' Response.Write calls render it.
        ZT.OtherLabelObject = New Other

        ZT.OtherLabelObject.RecordCount = ArticleRecordCount
        ZT.OtherLabelObject.PageSize = s
        ZT.OtherLabelObject.CurrentPageIndex = page
        ZT.OtherLabelObject.WhereStr = WhereStr
        ZT.OtherLabelObject.ReturnFields = TemplateArray(5)
        ZT.OtherLabelObject.PageCount = PageCountNum
        ZT.OtherLabelObject.OrderStr = OrderStr
        TemplateArray = Nothing
        Response.Write(ZT.ShowTemplate("", Head(ZT, header, leftside, footer)))
        Response.Write(ZT.ShowTemplate("", InfoList))

        ZT.OtherLabelObject = Nothing
        ZT = Nothing
    End Sub

    ''' <summary>
    ''' Other holds this request's count, page size, page index, filter, fields and order, and uses
    ''' them to produce the list, count and pager output.
    ''' </summary>
    Public Class Other

        Public RecordCount, PageSize, CurrentPageIndex, PageCount As Integer
        Public WhereStr, ReturnFields, OrderStr As String


        ''' <summary>
        ''' The first argument part is the text returned when there are no rows. The second part is
        ''' the row template itself, or a label name loaded with LoadLabel when the argument starts
        ''' with "my_".
        ''' </summary>
        Public Function InfoSearchList(ByVal Argument As Object) As String
            Dim A() As String = SplitArgument(Argument, 1)
            Dim returnStr As String = A(0)
            If RecordCount = 0 Then
                A = Nothing
                Return returnStr
            End If
            Dim ListStr As String
            Dim ArticleList As String
            If Left(Argument, 3) = "my_" Then
                ArticleList = LoadLabel(A(1))
            Else
                ArticleList = A(1)
            End If
            A = Nothing
            If ArticleList = "" Then
                ListStr = Chr(-24144) & ArticleList & Chr(-24143) & "标签不存在或非法!"
            Else
                ' YT_Page receives the fields, table, filter, order, page size, page number and
                ' total count, and returns the rows for one page.
                Using Rs As System.Data.SqlClient.SqlDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New System.Data.Common.DbParameter() {New System.Data.SqlClient.SqlParameter("@Fieldstr", ReturnFields), New System.Data.SqlClient.SqlParameter("@tblName", ConfigurationManager.AppSettings("TablePrefix") & "Info"), New System.Data.SqlClient.SqlParameter("@Where", WhereStr), New System.Data.SqlClient.SqlParameter("@Orderby", OrderStr), New System.Data.SqlClient.SqlParameter("@pageSize", PageSize), New System.Data.SqlClient.SqlParameter("@page", CurrentPageIndex), New System.Data.SqlClient.SqlParameter("@Counts", RecordCount)})
                If Rs.HasRows Then
                    Dim sb As New System.Text.StringBuilder
                    Dim tArticleList As String
                    Dim i As Integer
                    While Rs.Read
                        tArticleList = ArticleList

                        ' Each column fills the placeholder named after its lowercased name with
                        ' the first two characters dropped, so I_Title fills {@title@}. The row
                        ' template is copied fresh for every row.
                        For i = 0 To Rs.FieldCount - 1
                            tArticleList = Replace(tArticleList, "{@" & Mid(LCase(Rs.GetName(i)), 3) & "@}", Rs(i).ToString())
                        Next
                        sb.Append(tArticleList)
                    End While
                    ListStr = sb.ToString
                    sb = Nothing
                Else
                    ListStr = returnStr
                End If
                End Using
            End If
            Return ListStr
        End Function


        ''' <summary>
        ''' Labels are matched case-insensitively. Any unrecognised label returns its own name
        ''' unchanged.
        ''' </summary>
        Public Function OtherLabel(ByVal L, ByVal A) As String
            Dim A1() As String
            Select Case LCase(L)
                Case "infosearchlist"
                    Return InfoSearchList(A)
                Case "counts"
                    Return RecordCount
                Case "nextpage"
                    ' The first two parts of the nextpage argument are converted to integers, and
                    ' the third part is passed as text together with the stored paging state.
                    A1 = SplitArgument(A, 2)
                    Dim ret As String = NextPage(RecordCount, PageSize, CurrentPageIndex, PageCount, Strint(A1(0)), Strint(A1(1)), A1(2))
                    A1 = Nothing
                    Return ret
            End Select
            Return L
        End Function

    End Class

End Class
