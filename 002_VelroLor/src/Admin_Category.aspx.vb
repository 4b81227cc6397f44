Imports System.Configuration
Imports System.Web
Imports System.Xml
Imports System.IO
Imports VelroLor.Data
Imports VelroLor.Comm
Imports System.Data
Imports System.Data.SqlClient

Partial Class Admin_Category
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs the category-tree admin page. When the query string carries Act, the page dispatches to
    ''' Add, Edit or Del, which change the category table, rebuild the cached category XML, write
    ''' the script in Errstr and end the response. Without Act, it renders a breadcrumb for the
    ''' current category and binds the repeater to that category's direct children. XMLDoc is loaded
    ''' when the page is created and is shared by all handlers as a snapshot of the categories
    ''' before this request. TID, TPath, TRootID and their neighbours are set in Page_Load before
    ''' any handler reads them.
    ''' </summary>
    Dim XMLDoc As XmlDocument = YTGlobal.LoadCacheList("Category")
    Dim Dr As SqlDataReader
    Dim Errstr As String
    Dim T_ID() As String
    Dim Path As String
    Dim Node As XmlNode
    Dim ThisID As Integer

    Dim TID As Integer
    Dim TPath As String = "", TPID As Integer
    Dim TName As String = "", TRootID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Admin.CheckLogin()
        If Admin.CheckPermissions("") = False Then
            Response.Write("您无权管理栏目分类！")
            Exit Sub
        End If
        TID = YTGlobal.Strint(Request.QueryString("TID"))
        YTGlobal.CheckTID(TID, TPath, TPID, TName, TRootID)
        Dim Act As String = YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower
        If Not Act = "" Then
            Select Case Act
                Case "add"
                    Add()
                Case "edit"
                    Edit()
                Case "del"
                    Del()
            End Select
            ' The snapshot is dropped and the cache is rebuilt ordered by T_OrderID, so later
            ' requests see the changes; handlers never reread XMLDoc after writing.
            XMLDoc = Nothing
            YTGlobal.DataToXml("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "Category] Order By T_OrderID", "Category", "CategoryList") '更新栏目缓存
            T_ID = Nothing
            Response.Write(Errstr)
            ' Ending here keeps the listing from rendering after an action; the output is only the
            ' redirect or alert script.
            Response.End()
        End If

        Dim tStr As String = ""
        Dim TPathArr() As String
        If TID > 0 Then
            TPathArr = Split(TPath, ",")
            ' Elements 0 and 1 and the last element of the split path are skipped, so a path that
            ' splits into five elements yields links for elements 2 and 3.
            For i As Integer = 2 To UBound(TPathArr) - 1
                tStr &= " &gt; <a href=""?TID=" & TPathArr(i) & """>"
                ' The link text comes from the cache by t_id; if a path id has no cached node,
                ' SelectSingleNode returns Nothing and reading Attributes throws.
                tStr &= XMLDoc.DocumentElement.SelectSingleNode("category[@t_id=" & TPathArr(i) & "]").Attributes("t_name").Value
                tStr &= "</a> "
            Next
            TPathArr = Nothing
        End If
        Navigation.Text = tStr

        ' TID 0 lists the top-level categories, matching Add, which treats TID 0 as the root
        ' level.
        CategoryRepeater.DataSource = XMLDoc.DocumentElement.SelectNodes("category[@t_pid=" & TID & "]")
        CategoryRepeater.DataBind()
        XMLDoc = Nothing
    End Sub
    Sub Del()
        ' Ids come from the query string as a comma-separated list with spaces removed.
        T_ID = Split(YTGlobal.ReplaceTitle(Request.QueryString("T_ID")).Replace(" ", ""), ",")
        For i As Integer = 0 To UBound(T_ID)
            ThisID = YTGlobal.Strint(T_ID(i))
            Node = XMLDoc.DocumentElement.SelectSingleNode("category[@t_id='" & ThisID & "']")
            ' The loop stops at the first unknown id, so ids earlier in the list stay deleted.
            If Node Is Nothing Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            Else
                ' TPID is overwritten on each pass, so the final redirect goes to the parent of
                ' the last id.
                TPID = CInt(Node.Attributes("t_pid").Value)
                Path = Node.Attributes("t_path").Value
            End If
            Node = Nothing

            ' Prefix matching on T_Path removes the category and every descendant, because each
            ' child's path begins with its parent's path.
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Category] Where T_Path Like '" & Path & "%'")
            Dr = DbHelper.ExecuteReader(CommandType.Text, "Select I_RanNum,I_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_CategoryPath Like '" & Path & "%'")
            ' For each info row under the subtree, its type-0 comments and its files keyed by
            ' I_RanNum are removed before the info rows themselves.
            If Dr.HasRows Then
                Do While Dr.Read
                    DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_Type=0 And C_Adid=" & Dr("I_ID"))
                    YTGlobal.RanNumDelFile(Dr("I_RanNum"))
                Loop
                DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_CategoryPath Like '" & Path & "%'")
            End If
            Dr.Close()

            ' Generated pages named PageName_CategoryID.html in each template folder are deleted
            ' for the subtree; newslist pages are excluded here and in the row delete below.
            Dr = DbHelper.ExecuteReader(CommandType.Text, "Select D_PageName,D_CategoryID,T_Folder From [" & ConfigurationManager.AppSettings("TablePrefix") & "TemplateData],[" & ConfigurationManager.AppSettings("TablePrefix") & "Template] Where T_Type=0 and T_ID=D_TID And D_CategoryPath Like '" & Path & "%' And D_PageName<>'newslist'")
            Do While Dr.Read
                Dim FilePath As String = Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/Template/" & Dr("T_Folder") & "/" & Dr("D_PageName") & "_" & CStr(Dr("D_CategoryID")) & ".html")
                If File.Exists(FilePath) Then
                    File.Delete(FilePath)
                End If
            Loop
            Dr.Close()
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Where D_Type=0 And D_CategoryPath Like '" & Path & "%'" & " And D_PageName<>'newslist'")
        Next
        Errstr = "<script>alert('删除成功!');location='Admin_Category.aspx?TID=" & TPID & "';</script>"
    End Sub
    Sub Add()
        Dim CountRows As Integer = YTGlobal.Strint(Request.Form("CountRows"))
        Dim Name As String, OrderID As Integer, Money As Integer, Color As String, AddedNames As New List(Of String)
        ' The loop is inclusive, so CountRows 2 reads rows Name_0 through Name_2.
        For i As Integer = 0 To CountRows
            Name = YTGlobal.ReplaceTitle(Request.Form("Name_" & i)).Replace("&nbsp;", "")
            OrderID = YTGlobal.Strint(Request.Form("OrderID_" & i))
            Money = YTGlobal.Strint(Request.Form("Money_" & i))
            Color = YTGlobal.ReplaceTitle(Request.Form("Color_" & i))
            If Not Name = "" Then
                ' A name is skipped if the cache already holds it under the same parent. Because
                ' the cache is not refreshed mid-loop, AddedNames catches repeats within the same
                ' post.
                If XMLDoc.DocumentElement.SelectSingleNode("category[@t_pid='" & TID & "'][@t_name='" & Name & "']") Is Nothing AndAlso Not AddedNames.Contains(Name) Then
                    AddedNames.Add(Name)
                    ' ThisID is passed into the insert call and then used as the new row's id by
                    ' the two updates that follow.
                    DbHelper.ExecuteNonQuery(ThisID, "Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "Category] (T_Pid,T_Path,T_Name,T_OrderID,T_Money,T_Color,T_RootID) values (" & TID & ",'" & TPath & "','" & Name.Replace("'", "''") & "'," & OrderID & "," & Money & ",'" & Color.Replace("'", "''") & "'," & TRootID & ")")
                    ' The path becomes the parent path plus the new id and a comma; for example,
                    ' TPath "0,3," and ThisID 12 give "0,3,12,".
                    DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Category] Set T_Path='" & TPath & ThisID & ",' Where T_ID=" & ThisID)
                    If TID = 0 Then
                        ' A top-level category is its own root.
                        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Category] Set T_RootID=" & ThisID & " Where T_ID=" & ThisID)
                    End If
                End If
            End If
        Next
        Errstr = "<script>location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
    Sub Edit()
        T_ID = Split(YTGlobal.ReplaceTitle(Request.Form("T_ID")).Replace(" ", ""), ",")

        Dim CPID As Integer
        For i As Integer = 0 To UBound(T_ID)
            ThisID = YTGlobal.Strint(T_ID(i))
            ' Form fields are keyed by each category id, e.g. T_Name_12.
            Dim Name As String = YTGlobal.ReplaceTitle(Request.Form("T_Name_" & ThisID)).Replace("&nbsp;", "")

            Dim OrderID As Integer = YTGlobal.Strint(Request.Form("T_OrderID_" & ThisID))
            Dim Money As Integer = YTGlobal.Strint(Request.Form("T_Money_" & ThisID))
            Dim Color As String = YTGlobal.ReplaceTitle(Request.Form("T_Color_" & ThisID))

            ' A zero id or an empty name aborts the whole edit, but rows updated on earlier passes
            ' remain changed.
            If ThisID = 0 OrElse Name = "" Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            Node = XMLDoc.DocumentElement.SelectSingleNode("category[@t_id='" & ThisID & "']")
            If Node Is Nothing Then
                Node = Nothing
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            Else
                ' The parent id limits the duplicate-name check to siblings.
                CPID = CInt(Node.Attributes("t_pid").Value)
            End If
            Node = Nothing

            ' The category itself is excluded, so re-saving an unchanged name is allowed; a clash
            ' with a sibling stops the edit.
            If Not XMLDoc.DocumentElement.SelectSingleNode("category[@t_id!='" & ThisID & "'][@t_pid='" & CPID & "'][@t_name='" & Name & "']") Is Nothing Then
                Errstr = "<script>alert('分类名" & Chr(-24144) & HttpUtility.JavaScriptStringEncode(Name) & Chr(-24143) & "重复！');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
                Exit Sub
            End If
            ' Only name, order, money and colour change; the parent, path and root are left as
            ' they were.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Category] Set T_Name='" & Name.Replace("'", "''") & "',T_OrderID=" & OrderID & ",T_Money=" & Money & ",T_Color='" & Color.Replace("'", "''") & "' Where T_ID=" & ThisID)
        Next
        Errstr = "<script>alert('恭喜您！修改成功!');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
End Class
