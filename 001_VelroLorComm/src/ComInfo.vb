Imports System.Data.SqlClient
Imports VelroLor.Data
Imports System.Configuration
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Web

Public Class ComInfo
    ' Each request thread keeps its own shop, so two shops shown at once do not mix.
    <ThreadStatic()> Public Shared ComID As Integer
    <ThreadStatic()> Public Shared Errstr As String
    <ThreadStatic()> Public Shared TemplateText As String
    <ThreadStatic()> Public Shared TemplateFolder As String
    <ThreadStatic()> Public Shared ComInfoDt As DataTable
    <ThreadStatic()> Public Shared ComInfoCategory As DataTable
    <ThreadStatic()> Public Shared ComOnlineDt As DataTable
    ''' <summary>
    ''' A ThreadStatic field initializer runs only on the first thread that touches the class, so
    ''' other threads start with Nothing here; ShowCommentsProject re-creates the array for that
    ''' case.
    ''' </summary>
    <ThreadStatic()> Private Shared CommentsArray = New String(3) {"", "", "", ""}

    '清空信息
    Public Shared Sub Clear()
        Errstr = ""
        ComID = 0
        CommentsArray = New String(3) {"", "", "", ""}
        If ComOnlineDt IsNot Nothing Then
            ComOnlineDt.Dispose()
            ComOnlineDt = Nothing
        End If
        If ComInfoDt IsNot Nothing Then
            ComInfoDt.Dispose()
            ComInfoDt = Nothing
        End If
        If ComInfoCategory IsNot Nothing Then
            ComInfoCategory.Dispose()
            ComInfoCategory = Nothing
        End If
        YTGlobal.IsGenuineUser()
    End Sub

    Public Shared Sub GetComInfo()
        ' Cached per thread: once loaded, the row is reused until Clear runs, even if ComID
        ' changes. An early exit also leaves Errstr as it was.
        If ComInfoDt IsNot Nothing Then Exit Sub
        ComInfoDt = DbHelper.ExecuteDataset("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID).Tables(0)
        ' OrElse matters here: with no rows, the U_ComMark lookup on row 0 is never evaluated. A
        ' mark of 0 reads as a missing shop, 1 as pending review, and any other value leaves
        ' Errstr empty.
        If ComInfoDt.Rows.Count = 0 OrElse ComInfoDt.Rows(0)("U_ComMark") = 0 Then
            [Errstr] = "您访问的商铺不存在！"
        ElseIf ComInfoDt.Rows(0)("U_ComMark") = 1 Then
            [Errstr] = "商铺审核中..."
        End If
    End Sub


    '加载模板
    Public Shared Sub LoadTemplate(ByVal PageName As String)
        GetComInfo()
        ' Callers must check Errstr after this call. On a missing or pending shop, TemplateText
        ' keeps whatever it held before.
        If Errstr <> "" Then Exit Sub
        Dim TemplateID As Integer = ComInfoDt.Rows(0)("U_ComTemplateID")
        If TemplateID > 0 Then
            ' DateDiff is negative when the stored date is earlier than today; a date of yesterday
            ' gives -1. The paid template is then switched off in the database and the default is
            ' used.
            If DateDiff("d", Today, ComInfoDt.Rows(0)("U_ComTemplateDate")) < 0 Then
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComTemplateID=0 Where U_ID=" & ComID)
                TemplateID = 0
            End If
        End If
        Dim XmlDoc As XmlDocument = YTGlobal.LoadCacheList("comtemplate")
        If TemplateID > 0 Then
            ' An ID missing from the cached template list drops back to the default below, even if
            ' TemplateText still holds text from an earlier call.
            Dim Node As XmlNode = XmlDoc.DocumentElement.SelectSingleNode("comtemplate[@c_id='" & TemplateID & "']")
            If Node Is Nothing Then
                TemplateID = 0
            Else
                TemplateFolder = Node.Attributes("c_folder").Value
                TemplateText = YTGlobal.ReadFile("Resource/ComTemplate/" & TemplateFolder & "/" & PageName & ".HTML")
                Node = Nothing
            End If
        End If
        ' Also reached when the chosen template exists but its page file reads as empty. The list
        ' must contain a node with c_default='1', because Node is used without a null check.
        If TemplateID = 0 OrElse TemplateText = "" Then
            '重新调取默认的
            Dim Node As XmlNode = XmlDoc.DocumentElement.SelectSingleNode("comtemplate[@c_default='1']")
            TemplateText = YTGlobal.ReadFile("Resource/ComTemplate/" & Node.Attributes("c_folder").Value & "/" & PageName & ".HTML")
            TemplateID = Node.Attributes("c_id").Value
            TemplateFolder = Node.Attributes("c_folder").Value
            Node = Nothing
        End If
        If TemplateText = "" Then Errstr = "模板丢失。"
    End Sub

    '商铺分类
    Public Shared Function ShowComCategory(ByVal Argument As String) As String
        Dim StrBuilder As New StringBuilder
        Dim Temp As String() = YTGlobal.SplitArgument(Argument, 4)
        Dim MyStr As String = ""
        If Left(Trim(Temp(4)), 3) = "my_" Then
            MyStr = YTGlobal.LoadLabel(Temp(4))
        Else
            MyStr = Temp(4)
        End If
        If MyStr = "" Then
            MyStr = Temp(4)
            Temp = Nothing
            Return Chr(-24144) & MyStr & Chr(-24143) & "标签不存在或非法!"
        End If
        Dim ID As Integer = YTGlobal.Strint(Temp(2))
        Dim R() As DataRow
        ' The shop's categories are loaded once per thread in T_OrderID order and then filtered in
        ' memory with DataTable.Select.
        If ComInfoCategory Is Nothing Then
            ComInfoCategory = DbHelper.ExecuteDataset("Select t_id,t_pid,t_name,t_path,t_type,t_target,t_selcoltype,t_url From [" & _
                ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Where T_ComID=" & ComID & " Order By T_OrderID").Tables(0)
        End If
        Dim iCount As Integer
        Dim iCount1 As Integer, iCount2 As Integer
        Dim P As Integer = YTGlobal.Strint(Temp(3))
        Select Case Temp(1)
            ' Mode 1 lists the children of ID. iCount1 is already 1 at the first check, so a P of
            ' 0 or less never matches and every child is listed.
            Case 1
                iCount1 = 0
                R = ComInfoCategory.Select("t_pid=" & ID & " And t_type=" & YTGlobal.Strint(Temp(0)))
                For Each Row As DataRow In R
                    iCount1 += 1
                    StrBuilder.Append(ReplaceComCategory(Row, MyStr))
                    If iCount1 = P Then Exit For
                Next
                R = Nothing
            ' Mode 2 walks the ancestors stored in t_path. For a path of ",0,3,7," Split gives "",
            ' "0", "3", "7", "" with UBound 4.
            Case 2
                R = ComInfoCategory.Select("t_id=" & ID & " And t_type=" & YTGlobal.Strint(Temp(0)))
                If R.Length > 0 Then
                    Dim PathArr() As String = Split(R(0)("t_path"), ",")
                    R = Nothing
                    If P > 0 Then
                        ' With that path, iCount is 2 and P is capped to it. P=1 picks PathArr(2)
                        ' "3" and P=2 picks PathArr(3) "7", so P counts levels after the first
                        ' entry.
                        iCount = UBound(PathArr) - 2
                        If iCount < P Then P = iCount
                        R = ComInfoCategory.Select("t_id=" & PathArr(P + 1) & " And t_type=" & YTGlobal.Strint(Temp(0)))
                        If R.Length > 0 Then StrBuilder.Append(ReplaceComCategory(R(0), MyStr))
                        R = Nothing
                    Else
                        ' Reached when Temp(3) converts to zero or less. By default the loop
                        ' covers PathArr(1) to PathArr(UBound-1), "0", "3" and "7" in the example,
                        ' skipping the empty ends.
                        P = 1 : iCount2 = UBound(PathArr) - 1
                        ' A value of "a|b" sets the range to start at a+1 and end at most at b.
                        ' For "1|2" with the example path, iCount2 becomes 2 and P becomes 2, so
                        ' only "3" is rendered; a start outside the range resets to 1.
                        If InStr(Temp(3), "|") Then
                            Dim Str1() As String = Split(Temp(3), "|")
                            P = YTGlobal.Strint(Str1(1))
                            If iCount2 > P Then iCount2 = P
                            P = YTGlobal.Strint(Str1(0)) + 1
                            If P > iCount2 Or P < 1 Then P = 1
                            Str1 = Nothing
                            If P > iCount2 Then iCount2 = P
                        End If
                        For iCount1 = P To iCount2
                            R = ComInfoCategory.Select("t_id=" & PathArr(iCount1) & " And t_type=" & YTGlobal.Strint(Temp(0)))
                            If R.Length > 0 Then StrBuilder.Append(ReplaceComCategory(R(0), MyStr))
                            R = Nothing
                        Next
                    End If
                    PathArr = Nothing
                End If
            ' Any other mode renders the single category ID when P is 0. Otherwise it renders the
            ' P-th child of ID, counted from 1, and nothing when P exceeds the child count.
            Case Else
                If P = 0 Then
                    R = ComInfoCategory.Select("t_id=" & ID & " And t_type=" & YTGlobal.Strint(Temp(0)))
                    If R.Length > 0 Then
                        StrBuilder.Append(ReplaceComCategory(R(0), MyStr))
                    End If
                    R = Nothing
                Else
                    R = ComInfoCategory.Select("t_pid=" & ID & " And t_type=" & YTGlobal.Strint(Temp(0)))
                    If R.Length > 0 And P <= R.Length Then
                        StrBuilder.Append(ReplaceComCategory(R(P - 1), MyStr))
                    End If
                    R = Nothing
                End If
        End Select
        Temp = Nothing
        Dim Str As String = StrBuilder.ToString
        StrBuilder = Nothing
        Return Str
    End Function

    ''' <summary>
    ''' Numeric id and pid go in as they are. The text fields are HTML-encoded before they replace
    ''' their placeholders.
    ''' </summary>
    Public Shared Function ReplaceComCategory(ByRef R As DataRow, ByVal Str As String) As String
        Str = Replace(Str, "{@id@}", R("t_id").ToString)
        Str = Replace(Str, "{@pid@}", R("t_pid").ToString)
        Str = Replace(Str, "{@name@}", HttpUtility.HtmlEncode(R("t_name").ToString))
        Str = Replace(Str, "{@target@}", HttpUtility.HtmlEncode(R("t_target").ToString))
        Str = Replace(Str, "{@selcoltype@}", HttpUtility.HtmlEncode(R("t_selcoltype").ToString))
        Str = Replace(Str, "{@url@}", HttpUtility.HtmlEncode(R("t_url").ToString))
        Return Replace(Str, "{@path@}", HttpUtility.HtmlEncode(R("t_path").ToString))
    End Function

    Public Shared Function CompanyProductList(ByVal Argument As String) As String
        ' Temp(0) is a site category, Temp(1) a shop category, Temp(2) the row count, Temp(3) the
        ' sort, Temp(4) the field list and Temp(5) the row markup.
        Dim Temp As String() = YTGlobal.SplitArgument(Argument, 5)
        Dim MyStr As String = ""
        If Left(Trim(Temp(5)), 3) = "my_" Then
            MyStr = YTGlobal.LoadLabel(Temp(5))
        Else
            MyStr = Temp(5)
        End If
        If MyStr = "" Then
            MyStr = Temp(5)
            Temp = Nothing
            Return "CompanyProductList" & Chr(-24144) & MyStr & Chr(-24143) & "标签不存在或非法!"
        End If
        ' Only word characters, commas and pipes survive, and each field gets the P_ prefix:
        ' "Name|Price" or "Name,Price" becomes "P_Name,P_Price". An empty list selects ID and
        ' name.
        If Temp(4) <> "" Then Temp(4) = Regex.Replace(Temp(4), "[^\w,|]", "")
        If Temp(4) = "" Then
            Temp(4) = "P_ID,P_Name"
        Else
            Temp(4) = "P_" & Replace(Temp(4).Replace(",", "|"), "|", ",P_")
        End If
        Dim Sql As New StringBuilder
        ' A count below 1 is raised to 1, so at least one row is requested.
        Sql.Append("Select Top ").Append(IIf(YTGlobal.Strint(Temp(2)) < 1, "1", YTGlobal.Strint(Temp(2)))).Append(" ").Append(IIf(Temp(4) = "", "*", Temp(4))).Append(" From [").Append(ConfigurationManager.AppSettings("TablePrefix")).Append("ComProduct] Where ")
        If YTGlobal.Strint(Temp(0)) > 0 Then Sql.Append("P_CategoryPath Like '%,").Append(YTGlobal.Strint(Temp(0))).Append(",%' And ")
        ' With a shop category given, rows are filtered by that category path alone instead of by
        ' P_ComID.
        If YTGlobal.Strint(Temp(1)) > 0 Then
            Sql.Append("P_ComCategoryPath Like '%,").Append(YTGlobal.Strint(Temp(1))).Append(",%'")
        Else
            Sql.Append("P_ComID=").Append(ComID)
        End If
        Sql.Append(" Order By ")
        Select Case YTGlobal.Strint(Temp(3))
            Case 1
                Sql.Append("P_Price Asc,")
            Case 2
                Sql.Append("P_Price Desc,")
            Case 3
                Sql.Append("P_Popularity Asc,")
            Case 4
                Sql.Append("P_Popularity Desc,")
        End Select
        ' P_ID Desc always comes last: it is the whole order for unknown sort values and the
        ' tie-break for sorts 1 to 4.
        Sql.Append("P_ID Desc")
        Temp = Nothing
        Dim B As New StringBuilder
        ' The Sql builder is emptied and reused as a per-row buffer for the markup.
        Dim Rs As SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, Sql.ToString)
        Sql.Remove(0, Sql.Length)
        Dim j As Integer
        While Rs.Read
            Sql.Append(MyStr)
            For j = 0 To Rs.FieldCount - 1
                ' The placeholder name is the column name minus its first two characters,
                ' lowercased, so P_Name fills {@name@}. Values are inserted as the reader returns
                ' them.
                Sql.Replace("{@" & Rs.GetName(j).Substring(2).ToLower & "@}", Rs(j).ToString)
            Next
            ' Reading Rs("P_ID") requires ID to be among the selected fields; the default list
            ' includes it.
            B.Append(Sql.Replace("{@pageurl@}", "product.aspx?id=" & Rs("P_ID").ToString))
            Sql.Remove(0, Sql.Length)
        End While
        Rs.Close()
        Dim str As String = B.ToString
        B = Nothing
        Return str
    End Function

    Public Shared Function CompanyAboutList(ByVal Argument As String) As String
        ' Temp(0) is the row count, where 0 or less omits Top and returns all rows. Temp(1) is the
        ' field list, given the A_ prefix as in the product list, and Temp(2) is the row markup.
        Dim Temp As String() = YTGlobal.SplitArgument(Argument, 2)
        Dim MyStr As String = ""
        If Left(Trim(Temp(2)), 3) = "my_" Then
            MyStr = YTGlobal.LoadLabel(Temp(2))
        Else
            MyStr = Temp(2)
        End If
        If MyStr = "" Then
            MyStr = Temp(2)
            Temp = Nothing
            Return "CompanyAboutList" & Chr(-24144) & MyStr & Chr(-24143) & "标签不存在或非法!"
        End If
        If Temp(1) <> "" Then Temp(1) = Regex.Replace(Temp(1), "[^\w,|]", "")
        If Temp(1) = "" Then
            Temp(1) = "A_ID,A_Title"
        Else
            Temp(1) = "A_" & Replace(Temp(1).Replace(",", "|"), "|", ",A_")
        End If
        Dim Sql As New StringBuilder
        Sql.Append("Select")
        If YTGlobal.Strint(Temp(0)) > 0 Then
            Sql.Append(" Top " & YTGlobal.Strint(Temp(0)))
        End If
        Sql.Append(" ").Append(Temp(1)).Append(" From [").Append(ConfigurationManager.AppSettings("TablePrefix")) _
        .Append("ComAbout] Where ").Append("A_ComID=").Append(ComID)
        ' About pages follow their manual order, with newer IDs first among equal A_OrderID
        ' values.
        Sql.Append(" Order By ").Append("A_OrderID Asc,A_ID Desc")
        Temp = Nothing
        Dim B As New StringBuilder
        Dim Rs As SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, Sql.ToString)
        Sql.Remove(0, Sql.Length)
        Dim j As Integer
        While Rs.Read
            Sql.Append(MyStr)
            For j = 0 To Rs.FieldCount - 1
                Sql.Replace("{@" & Rs.GetName(j).Substring(2).ToLower & "@}", Rs(j).ToString)
            Next
            B.Append(Sql.Replace("{@pageurl@}", "About.aspx?id=" & Rs("A_ID").ToString))
            Sql.Remove(0, Sql.Length)
        End While
        Rs.Close()
        Rs = Nothing
        Dim str As String = B.ToString
        B = Nothing
        Return str
    End Function

    Public Shared Function CompanyNewsList(ByVal Argument As String) As String
        ' Temp(0) is a shop category, Temp(1) the row count (at least 1), Temp(2) the sort,
        ' Temp(3) the field list with the N_ prefix, and Temp(4) the row markup.
        Dim Temp As String() = YTGlobal.SplitArgument(Argument, 4)
        Dim MyStr As String = ""
        If Left(Trim(Temp(4)), 3) = "my_" Then
            MyStr = YTGlobal.LoadLabel(Temp(4))
        Else
            MyStr = Temp(4)
        End If
        If MyStr = "" Then
            MyStr = Temp(4)
            Temp = Nothing
            Return "CompanyNewsList" & Chr(-24144) & MyStr & Chr(-24143) & "标签不存在或非法!"
        End If
        If Temp(3) <> "" Then Temp(3) = Regex.Replace(Temp(3), "[^\w,|]", "")
        If Temp(3) = "" Then
            Temp(3) = "N_ID,N_Title"
        Else
            Temp(3) = "N_" & Replace(Temp(3).Replace(",", "|"), "|", ",N_")
        End If
        Dim Sql As New StringBuilder
        Sql.Append("Select Top ").Append(IIf(YTGlobal.Strint(Temp(1)) < 1, "1", YTGlobal.Strint(Temp(1)))).Append(" ").Append(IIf(Temp(3) = "", "*", Temp(3))).Append(" From [").Append(ConfigurationManager.AppSettings("TablePrefix")) _
            .Append("ComNews] Where ")
        If YTGlobal.Strint(Temp(0)) > 0 Then
            Sql.Append("N_ComCategoryPath Like '%,").Append(YTGlobal.Strint(Temp(0))).Append(",%'")
        Else
            Sql.Append("N_ComID=").Append(ComID)
        End If
        Sql.Append(" Order By ")
        ' Sort 1 is oldest first, 2 most popular first, 3 least popular first; any other value is
        ' newest first.
        Select Case YTGlobal.Strint(Temp(2))
            Case 1
                Sql.Append("N_ID Asc")
            Case 2
                Sql.Append("N_Popularity Desc,N_ID Desc")
            Case 3
                Sql.Append("N_Popularity Asc,N_ID Desc")
            Case Else
                Sql.Append("N_ID Desc")
        End Select
        Temp = Nothing
        Dim B As New StringBuilder
        Dim Rs As SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, Sql.ToString)
        Sql.Remove(0, Sql.Length)
        Dim j As Integer
        While Rs.Read
            Sql.Append(MyStr)
            For j = 0 To Rs.FieldCount - 1
                Sql.Replace("{@" & Rs.GetName(j).Substring(2).ToLower & "@}", Rs(j).ToString)
            Next
            B.Append(Sql.Replace("{@pageurl@}", "news.aspx?id=" & Rs("N_ID").ToString))
            Sql.Remove(0, Sql.Length)
        End While
        Rs.Close()
        Dim str As String = B.ToString
        B = Nothing
        Return str
    End Function

    '商铺答疑
    Public Shared Function CompanyOnline(ByVal Argument As String) As String
        ' Contacts for the shop are loaded once per thread and filtered in memory on each call.
        If ComOnlineDt Is Nothing Then  '加载商铺答疑
            ComOnlineDt = DbHelper.ExecuteDataset("Select o_id,o_name,o_uin,o_type From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComOnline] Where O_ComID=" & ComID).Tables(0)
        End If
        Dim Temp As String() = YTGlobal.SplitArgument(Argument, 2)
        Dim MyStr As String = ""
        If Left(Trim(Temp(2)), 3) = "my_" Then
            MyStr = YTGlobal.LoadLabel(Temp(2))
        Else
            MyStr = Temp(2)
        End If
        If MyStr = "" Then
            MyStr = Temp(2)
            Temp = Nothing
            Return "CompanyOnline" & Chr(-24144) & MyStr & Chr(-24143) & "标签不存在或非法!"
        End If
        ' Temp(0) selects the contact type and Temp(1) caps the rows. iRowCount is already 1 at
        ' the first comparison, so a cap of 0 renders every match.
        Dim RowCount As Short = YTGlobal.Strint(Temp(1))
        Dim B As New StringBuilder
        Dim R As DataRow() = ComOnlineDt.Select("o_type=" & YTGlobal.Strint(Temp(0)))
        Dim iRowCount As Short
        Dim StrBox As String
        For Each Row As DataRow In R
            iRowCount += 1
            StrBox = Replace(MyStr, "{@id@}", Row("o_id").ToString)
            StrBox = Replace(StrBox, "{@name@}", HttpUtility.HtmlEncode(Row("o_name").ToString))
            StrBox = Replace(StrBox, "{@uin@}", HttpUtility.HtmlEncode(Row("o_uin").ToString))
            B.Append(Replace(StrBox, "{@type@}", Row("o_type").ToString))
            If iRowCount = RowCount Then Exit For
        Next
        R = Nothing
        Temp = Nothing
        StrBox = B.ToString
        B = Nothing
        Return StrBox
    End Function
    ''' <summary>
    ''' Returns one of up to four comment strings chosen from the shop's industry: Argument 1 to 3
    ''' picks that slot, and anything else picks slot 0.
    ''' </summary>
    Public Shared Function ShowCommentsProject(ByVal Argument As String) As String
        Dim CommentsStr As String = ""
        If CommentsArray Is Nothing Then CommentsArray = New String(3) {"", "", "", ""}
        ' An empty slot 0 means not computed. If no industry yields comments, the lookup repeats
        ' on every call.
        If CommentsArray(0) = "" Then
            ' Needs the shop row to exist, since row 0 is read without checking Errstr. Every ID
            ' on the industry path must also be in the cached industry list.
            GetComInfo()
            Dim IndustryPath As String() = Split(ComInfoDt.Rows(0)("U_ComIndustryPath"), ",")
            Dim XmlDoc As XmlDocument = YTGlobal.LoadCacheList("industry")
            Dim i As Integer
            ' Walks the industry path from its deepest entry back to index 2 and stops at the
            ' first industry with non-empty i_comments. For ",1,5,9," that checks "9" and then
            ' "5"; "1" at index 1 is never read.
            For i = UBound(IndustryPath) - 1 To 2 Step -1
                CommentsStr = XmlDoc.DocumentElement.SelectSingleNode("industry[@i_id='" & IndustryPath(i) & "']").Attributes("i_comments").Value
                If CommentsStr <> "" Then Exit For
            Next
            IndustryPath = Nothing
            IndustryPath = Split(CommentsStr, ",")
            Dim iCount As Short = 0
            ' Empty entries are skipped, and at most four values fill the slots in order. Slots
            ' beyond those found keep the empty string.
            For i = 0 To UBound(IndustryPath)
                If IndustryPath(i) <> "" Then
                    CommentsArray(iCount) = IndustryPath(i)
                    iCount += 1
                    If iCount = 4 Then Exit For
                End If
            Next
            IndustryPath = Nothing
        End If
        Select Case YTGlobal.Strint(Argument)
            Case 1
                Return CommentsArray(1)
            Case 2
                Return CommentsArray(2)
            Case 3
                Return CommentsArray(3)
            Case Else
                Return CommentsArray(0)
        End Select
    End Function

    '商铺广告
    Public Shared Function CompanyAd(ByVal Argument As String) As String
        ' Temp(0) is the row count, where 0 or less returns all ads, newest first. Temp(1) is the
        ' row markup; title, URL and picture are HTML-encoded into it.
        Dim Temp As String() = YTGlobal.SplitArgument(Argument, 1)
        Dim MyStr As String = ""
        If Left(Trim(Temp(1)), 3) = "my_" Then
            MyStr = YTGlobal.LoadLabel(Temp(1))
        Else
            MyStr = Temp(1)
        End If
        If MyStr = "" Then
            MyStr = Temp(1)
            Temp = Nothing
            Return "CompanyOnline" & Chr(-24144) & MyStr & Chr(-24143) & "标签不存在或非法!"
        End If
        Dim B As New StringBuilder
        Dim Sql As String = "Select"
        Dim RowCount As Short = YTGlobal.Strint(Temp(0))
        Temp = Nothing
        If RowCount > 0 Then Sql &= " Top " & RowCount
        Dim Rs As SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, Sql & " A_ID,A_Title,A_Url,A_Pic From [" & _
        ConfigurationManager.AppSettings("TablePrefix") & "ComAd] Where A_ComID=" & ComID & " Order By A_ID Desc")
        Dim StrBox As String
        While Rs.Read
            StrBox = Replace(MyStr, "{@id@}", Rs("A_ID").ToString)
            StrBox = Replace(StrBox, "{@title@}", HttpUtility.HtmlEncode(Rs("A_Title").ToString))
            StrBox = Replace(StrBox, "{@url@}", HttpUtility.HtmlEncode(Rs("A_Url").ToString))
            B.Append(Replace(StrBox, "{@pic@}", HttpUtility.HtmlEncode(Rs("A_Pic").ToString)))
        End While
        Rs.Close()
        Sql = B.ToString
        B = Nothing
        Return Sql
    End Function

End Class
