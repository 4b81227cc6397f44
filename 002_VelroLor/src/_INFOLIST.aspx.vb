Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Data.SqlClient

Public Class _INFOLIST
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Other carries the query settings that Page_Load fills in. Its count and page values are
    ''' worked out lazily, the first time a label that needs them goes through OtherLabel.
    ''' </summary>
    Public Class Other

        Public PageSize As Integer
        Public CurrentPageIndex As Integer
        Public WhereStr As String
        Public ReturnFields As String
        Public OrderStr As String
        ''' <summary>
        ''' RecordCount is -1 until ExeCount has run, which makes the count query run only once.
        ''' PageCount stays at 1 when the count is zero.
        ''' </summary>
        Private RecordCount = -1
        Private PageCount = 1
        ''' <summary>
        ''' PageCount is the page count rounded up. For example, 25 records at 10 per page gives 25
        ''' \ 10 + 1 = 3, while 20 records gives exactly 2. Page_Load replaces a zero page size with
        ''' 10 before this runs.
        ''' </summary>
        Public Sub ExeCount()
            If RecordCount = -1 Then
                RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(I_ID) From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Info] Where " & WhereStr))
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
        ''' The first part of the argument is the text returned when there is nothing to show. The
        ''' second part is the row template itself, or, when the argument starts with "my_", a label
        ''' name that YTGlobal.LoadLabel resolves. Callers must run ExeCount first, as OtherLabel
        ''' does; otherwise RecordCount is still -1 and is passed to the stored procedure as the
        ''' count.
        ''' </summary>
        Public Function CategoryInfoList(ByVal Argument As String) As String
            Dim arr() As String = YTGlobal.SplitArgument(Argument, 1)
            Dim noData As String = arr(0)
            CategoryInfoList = noData
            If RecordCount = 0 Then
                arr = Nothing
                Exit Function
            End If
            Dim lab As String
            If Left(Argument, 3) = "my_" Then
                lab = YTGlobal.LoadLabel(arr(1))
            Else
                lab = arr(1)
            End If
            arr = Nothing
            ' An empty row template gives back an error message instead of a list.
            If lab = "" Then
                CategoryInfoList = Chr(-24144) & lab & Chr(-24143) & "标签不存在或非法!"
                Exit Function
            End If
            Dim rd As SqlDataReader, strB As System.Text.StringBuilder, strS As String, intK As Integer
            ' YT_Page receives the field list, table name, filter, order, page size, page number
            ' and the count already known, and returns the rows for that page.
            rd = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", ReturnFields), New SqlParameter("@tblName", System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Info"), New SqlParameter("@Where", WhereStr), New SqlParameter("@Orderby", OrderStr), New SqlParameter("@pageSize", PageSize), New SqlParameter("@page", CurrentPageIndex), New SqlParameter("@Counts", RecordCount))
            If rd.HasRows Then
                strB = New System.Text.StringBuilder()
                Do While rd.Read()
                    strS = lab
                    ' Each column's name is lowercased and its first two characters are dropped to
                    ' form the placeholder. So I_Title fills {@title@}, and every row appends one
                    ' filled copy of the template.
                    For intK = 0 To rd.FieldCount - 1
                        strS = Replace(strS, "{@" & Mid(LCase(rd.GetName(intK)), 3) & "@}", rd(intK).ToString())
                    Next
                    strB.Append(strS)
                Loop
                CategoryInfoList = strB.ToString()
                strB = Nothing
            Else
                CategoryInfoList = noData
            End If
            rd.Close()
        End Function
        ''' <summary>
        ''' The label name is matched without regard to case, and an unknown name is returned
        ''' unchanged. For "counts", RecordCount is returned as text. For "nextpage", the argument
        ''' is split, its first two parts are taken as integers and the third is passed as given.
        ''' </summary>
        Public Function OtherLabel(ByVal L As String, ByVal A As String) As String
            Dim r As String
            Select Case LCase(L)
                Case "categoryinfolist"
                    ExeCount()
                    r = CategoryInfoList(A)
                Case "counts"
                    ExeCount()
                    r = RecordCount
                Case "nextpage"
                    ExeCount()
                    Dim arr() As String = YTGlobal.SplitArgument(A, 2)
                    r = YTGlobal.NextPage(RecordCount, PageSize, CurrentPageIndex, PageCount, YTGlobal.Strint(arr(0)), YTGlobal.Strint(arr(1)), arr(2))
                    arr = Nothing
                Case Else
                    r = L
            End Select
            OtherLabel = r
        End Function
    End Class

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim InfoList() As String, CID As Integer, CPath As String, CRootID As Integer, TID As Integer, CPID As Integer, TRootID As Integer, Key As String = "", TPath As String
        Dim CName As String, TName As String, TPID As Integer, Page As Integer
        CName = "" : CPath = ""
        YTGlobal.GetCID(CID, CPath, CPID, CName, CRootID)
        '判断类别是否正确
        TName = "" : TPath = ""
        TID = YTGlobal.Strint(Request.QueryString("TID"))
        YTGlobal.CheckTID(TID, TPath, TPID, TName, TRootID)
        If Not IsNothing(Request.QueryString("Key")) Then Key = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        Page = YTGlobal.Strint(Request.QueryString("Page"))
        ' A missing, zero or negative page number becomes page 1.
        If Page < 1 Then Page = 1
        Dim t As New VelroLor.Comm.Template
        t.CID = CID
        t.CPID = CPID
        t.CRootID = CRootID
        t.CName = CName
        t.CPath = CPath
        t.TID = TID
        t.TPID = TPID
        t.TRootID = TRootID
        t.TName = TName
        t.TPath = TPath
        ' The template splits on ∮ into at least eight sections. Sections 0–2 go to YTGlobal.Head,
        ' 3 is the list body, 4 holds filter rules, 5 holds sort rules, 6 is the field list and 7
        ' is the default page size.
        InfoList = Split(t.LoadTemplate("infolist"), "∮")
        If UBound(InfoList) < 7 Then
            InfoList = Nothing
            t = Nothing
            YTGlobal.ShowErr("模板文件错误！")
        End If
        If InfoList(3) = "" Then
            InfoList = Nothing
            t = Nothing
            YTGlobal.ShowErr("未找到列表主体模板！")
        End If
        ' An empty field list or "*" becomes "id,title". Prefixing a comma lets the check find id
        ' at the start as well, so "title" becomes "title,id".
        If InfoList(6) = "" OrElse InfoList(6) = "*" Then InfoList(6) = "id,title"
        If InStr("," & InfoList(6), ",id") = 0 Then InfoList(6) = InfoList(6) & ",id"
        Dim arr() As String = Split(InfoList(6), ","), i As Integer, str As String
        For i = 0 To UBound(arr)
            ' Each requested field is wrapped in commas so that it only matches a whole entry of
            ' the allowed list. For example, ",tit," fails even though "title" is allowed.
            If InStr(",userid,id,cityid,citypath,categoryid,categorypath,title,startdate,stopdate,text,pic,pics,previewpic,mark,top,bidding,biddingstopdate,color,optional,rannum,realname,email,qq,tel,ip,popularity,adddate,int_1,int_2,int_3,int_4,int_5,int_6,int_7,int_8,int_9,int_10,int_11,int_12,int_13,int_14,int_15,str_1,str_2,str_3,str_4,str_5,str_6,str_7,str_8,str_9,str_10,str_11,str_12,str_13,str_14,str_15,numeric_1,numeric_2,numeric_3,numeric_4,numeric_5,longstr_1,longstr_2,pic_1,text_1,text_2,date_1,date_2,", "," & arr(i) & ",") = 0 Then
                str = arr(i)
                arr = Nothing
                InfoList = Nothing
                t = Nothing
                YTGlobal.ShowErr("返回字段(" & str & ")错误！")
                Exit Sub
            End If
        Next
        arr = Nothing
        ' Every field gets the column prefix, so "id,title" becomes "i_id,i_title".
        InfoList(6) = "i_" & Replace(InfoList(6), ",", ",i_")
        ' The page size comes from the "s" query value, then from template section 7, and finally
        ' defaults to 10.
        Dim ls As Integer = YTGlobal.Strint(Request.QueryString("s"))
        If ls = 0 Then ls = YTGlobal.Strint(InfoList(7))
        If ls = 0 Then ls = 10
        Dim s As String
        Dim sf As String, sd As String, st As String, i1 As Integer
        ' The base filter keeps only entries with I_Mark=1 whose stop date is not before today.
        ' The default order puts top, bidding, newest start date and highest ID first.
        Dim W As String = "I_Mark=1 And I_StopDate>='" & Date.Today & "'", O As String = "I_Top Desc,I_Bidding Desc,I_StartDate Desc,I_ID Desc"
        If TID > 0 Then W = W & " And I_CategoryPath Like '" & TPath & "%'"
        If CID > 0 Then W = W & " And I_CityPath Like '" & CPath & "%'"
        If Key <> "" Then W = W & " And I_Title Like '%" & Replace(Key, "'", "''") & "%'"
        Dim arr1() As String, arr2() As String
        ' Each filter line has the form "param:type:clause". Type 3 takes an integer, type 2 a
        ' date, and type 1 text with its quotes doubled. Any other type keeps the value only if it
        ' converts to a nonzero integer. For type 3 the value is stored as text, so 0 becomes "0"
        ' and the clause is still added. For example, "cat:3:I_Int_1={@value@}" with ?cat=5 adds "
        ' And I_Int_1=5".
        If InfoList(4) <> "" Then
            arr1 = Split(InfoList(4), vbCrLf)
            For i = 0 To UBound(arr1)
                If arr1(i) <> "" Then
                    arr2 = Split(arr1(i), ":")
                    If UBound(arr2) = 2 AndAlso arr2(0) <> "" Then
                        s = YTGlobal.ReplaceTitle(Request.QueryString(arr2(0)))
                        Select Case arr2(1)
                            Case "3"
                                s = YTGlobal.Strint(s)
                            Case "2"
                                If Not IsDate(s) Then
                                    s = ""
                                End If
                            Case "1"
                                s = Replace(YTGlobal.ReplaceTitle(s), "'", "''")
                            Case Else
                                If YTGlobal.Strint(s) = 0 Then s = ""
                        End Select
                        If s <> "" AndAlso arr2(2) <> "" Then W = W & " And " & Replace(arr2(2), "{@value@}", s)
                    End If
                    arr2 = Nothing
                End If
            Next
            arr1 = Nothing
        End If
        ' Each sort line has the form "param:value:order". The first line whose query value equals
        ' its value, both compared as integers, replaces the default order, and later lines are
        ' ignored.
        If InfoList(5) <> "" Then
            arr1 = Split(InfoList(5), vbCrLf)
            For i1 = 0 To UBound(arr1)
                If arr1(i1) <> "" Then
                    arr = Split(arr1(i1), ":")
                    If UBound(arr) = 2 AndAlso YTGlobal.Strint(Request.QueryString(arr(0))) = YTGlobal.Strint(arr(1)) Then
                        O = arr(2)
                        Exit For
                    End If
                    arr = Nothing
                End If
            Next
            arr1 = Nothing
        End If
        ' The order is lowercased, and any term without a direction gets " asc". For example,
        ' "I_Top Desc,I_ID" becomes "Order By i_top desc,i_id asc". One pass of Replace collapses
        ' double spaces.
        If O <> "" Then
            arr = Split(LCase(O), ",")
            For i1 = 0 To UBound(arr)
                If Right(arr(i1), 4) <> " asc" AndAlso Right(arr(i1), 5) <> " desc" Then arr(i1) = arr(i1) & " asc"
            Next
            O = Replace("Order By " & Join(arr, ","), "  ", " ")
        End If
        sf = InfoList(0) : sd = InfoList(1) : st = InfoList(2) : s = InfoList(3)
        ' ExeCount and CategoryInfoList read these fields, so they are all set here, before either
        ' template below is shown.
        t.OtherLabelObject = New Other
        With t.OtherLabelObject
            .ReturnFields = InfoList(6)
            .WhereStr = W
            .OrderStr = O
            .PageSize = ls
            .CurrentPageIndex = Page
        End With
        InfoList = Nothing
        ' The header, built from sections 0–2, is written before the list body in section 3.
        Response.Write(t.ShowTemplate("", YTGlobal.Head(t, sf, sd, st)))
        '显示内容
        Response.Write(t.ShowTemplate("", s)) : t.OtherLabelObject = Nothing : t = Nothing
    End Sub

End Class
