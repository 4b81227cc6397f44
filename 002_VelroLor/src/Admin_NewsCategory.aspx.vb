Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports System.Web
Imports System.Configuration.ConfigurationManager
Imports VelroLor.Comm
Imports VelroLor.Data
Partial Class Admin_NewsCategory
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The category list is read from the cache under "NewsCategory". Add, Edit and Del check their
    ''' input against it before writing to the database. The XPath queries below rely on each
    ''' newscategory node carrying t_id, t_pid, t_name and t_path attributes.
    ''' </summary>
    Dim XMLDoc As XmlDocument = YTGlobal.LoadCacheList("NewsCategory")
    Dim Dr As SqlDataReader
    ''' <summary>
    ''' Holds the script text that Page_Load writes back after an action. Every exit path of Add,
    ''' Edit and Del sets it.
    ''' </summary>
    Dim Errstr As String
    Dim N_ID() As String
    Dim Path As String
    Dim Node As XmlNode
    ''' <summary>
    ''' Shared by the actions. Add passes it to ExecuteNonQuery and then uses it as the new row's
    ''' id. Edit and Del overwrite it on each loop pass.
    ''' </summary>
    Dim ThisID As Integer
    Dim NID As Integer
    ''' <summary>
    ''' NPath, NPID, NName and NRootID are passed to YTGlobal.CheckNID together with NID. Add then
    ''' uses NPath and NRootID as the parent category's path and root.
    ''' </summary>
    Dim NPath As String = ""
    Dim NPID As Integer
    Dim NName As String = ""
    Dim NRootID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Admin.CheckLogin()
        If Not Admin.CheckPermissions("") Then
            Response.Write("您无权管理新闻分类！")
            Exit Sub
        End If
        NID = YTGlobal.Strint(Request.QueryString("NID"))
        YTGlobal.CheckNID(NID, NPath, NPID, NName, NRootID)
        If Not IsPostBack Then
            ' Actions run only on a first request, never on a postback. The value is lower-cased,
            ' so "ADD" matches as well as "add".
            Dim Act As String = YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower
            If Act <> "" Then
                Select Case Act
                    Case "add"
                        Add()
                    Case "edit"
                        Edit()
                    Case "del"
                        Del()
                End Select
                XMLDoc = Nothing
                ' After any action, the cached list is rebuilt from the table, ordered by
                ' T_OrderID, so later requests see the change. The response then ends, so the
                ' listing below is not rendered.
                YTGlobal.DataToXml("Select * From [" & AppSettings("TablePrefix") & "NewsCategory] Order By T_OrderID", "NewsCategory", "NewsCategoryList")
                N_ID = Nothing
                Response.Write(Errstr)
                Response.End()
            End If
            Dim nav As String = ""
            If NID > 0 Then
                ' Paths end in a comma, as Add writes them, so Split leaves an empty last entry
                ' and UBound-1 is the last id. For entries x,y,5,12 plus the trailing comma,
                ' UBound is 4 and the loop reads indexes 2 and 3, giving 5 and 12.
                Dim arr() As String = Split(NPath, ",")
                For i As Integer = 2 To UBound(arr) - 1
                    nav += " &gt; <a href=""?NID=" & arr(i) & """>"
                    nav += XMLDoc.DocumentElement.SelectSingleNode("newscategory[@t_id=" & arr(i) & "]").Attributes("t_name").Value
                    nav += "</a> "
                Next
                arr = Nothing
            End If
            Navigation.Text = nav
            ' Lists only the direct children of NID; an NID of 0 lists the top-level categories.
            NewsCategoryRepeater.DataSource = XMLDoc.DocumentElement.SelectNodes("newscategory[@t_pid=" & NID & "]")
            NewsCategoryRepeater.DataBind()
            XMLDoc = Nothing
        End If
    End Sub

    Sub Add()
        Dim N_Name As String = YTGlobal.ReplaceTitle(Replace(Request.Form("N_Name"), "&nbsp;", ""))
        Dim N_OrderID As Integer = YTGlobal.Strint(Request.Form("N_OrderID"))
        If N_Name = "" Then
            Errstr = "<script>alert('非法提交');history.go(-1);</script>"
            Exit Sub
        End If

        ' The duplicate name check covers only siblings under the same parent, read from the
        ' cached list.
        If XMLDoc.DocumentElement.SelectSingleNode("newscategory[@t_pid='" & NID & "'][@t_name='" & N_Name & "']") IsNot Nothing Then
            Errstr = "<script>alert('分类名重复!');history.go(-1);</script>"
            Exit Sub
        End If
        ' ThisID receives the id of the inserted row. T_Path is first stored as the parent's path
        ' alone.
        DbHelper.ExecuteNonQuery(ThisID, "Insert Into [" & AppSettings("TablePrefix") & "NewsCategory] (T_Pid,T_Path,T_Name,T_OrderID,T_RootID) values (" & NID & ",'" & NPath & "','" & Replace(N_Name, "'", "''") & "'," & N_OrderID & "," & NRootID & ")")
        ' Appends the new id and a comma, so a parent path ending ",5," becomes ",5,12," for new
        ' id 12.
        DbHelper.ExecuteNonQuery("UpDate [" & AppSettings("TablePrefix") & "NewsCategory] Set T_Path='" & NPath & ThisID & ",' Where T_ID=" & ThisID & "")
        ' A top-level category becomes its own root; a child keeps the NRootID inserted above.
        If NID = 0 Then
            DbHelper.ExecuteNonQuery("UpDate [" & AppSettings("TablePrefix") & "NewsCategory] Set T_RootID=" & ThisID & " Where T_ID=" & ThisID & "")
        End If
        Errstr = "<script>location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

    Sub Del()

        ' The ids arrive comma-separated in the query string, with spaces removed.
        N_ID = Split(YTGlobal.ReplaceTitle(Request.QueryString("N_ID")).Replace(" ", ""), ",")
        For Num As Integer = 0 To UBound(N_ID)
            ThisID = YTGlobal.Strint(N_ID(Num))
            Node = XMLDoc.DocumentElement.SelectSingleNode("newscategory[@t_id='" & ThisID & "']")
            ' An unknown id stops the loop; categories already deleted in earlier passes stay
            ' deleted.
            If Node Is Nothing Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            ' NPID ends up holding the parent of the last id processed, which the final redirect
            ' uses.
            NPID = Node.Attributes("t_pid").Value
            Path = Node.Attributes("t_path").Value
            Node = Nothing
            ' A prefix match on the path removes the category and all its descendants. The
            ' trailing comma keeps ",1," from matching ",12,".
            DbHelper.ExecuteNonQuery("Delete From [" & AppSettings("TablePrefix") & "NewsCategory] Where T_Path Like '" & Path & "%'")
            Dr = DbHelper.ExecuteReader(1, "Select N_RanNum,N_ID From [" & AppSettings("TablePrefix") & "News] Where N_CategoryPath Like '" & Path & "%'")
            If Dr.HasRows = True Then
                Do While Dr.Read
                    ' Each news row's comments and files are removed before the news rows
                    ' themselves are bulk-deleted.
                    DbHelper.ExecuteNonQuery("Delete From [" & AppSettings("TablePrefix") & "Comments] Where C_Type=1 And C_Adid=" & Dr("N_ID"))
                    YTGlobal.RanNumDelFile(Dr("N_RanNum"))
                Loop
                DbHelper.ExecuteNonQuery("Delete From [" & AppSettings("TablePrefix") & "News] Where N_CategoryPath Like '" & Path & "%'")
            End If
            Dr.Close()
            Dim HTMLURL As String
            Dr = DbHelper.ExecuteReader(1, "Select D_PageName,D_CategoryID,T_Folder From [" & AppSettings("TablePrefix") & "TemplateData],[" & AppSettings("TablePrefix") & "Template] Where T_Type=0 and T_ID=D_TID And D_CategoryPath Like '" & Path & "%' And D_PageName='newslist'")
            Do While Dr.Read
                ' Generated list pages are named newslist_<category id>.html inside the template's
                ' folder.
                HTMLURL = Server.MapPath(AppSettings("WebPath") & "Resource/Template/" & Dr("T_Folder") & "/" & Dr("D_PageName") & "_" & Dr("D_CategoryID") & ".html")
                If File.Exists(HTMLURL) Then
                    File.Delete(HTMLURL)
                End If
            Loop
            Dr.Close()
            ' These rows are deleted only after the loop above, because the file names are read
            ' from them.
            DbHelper.ExecuteNonQuery("Delete From [" & AppSettings("TablePrefix") & "TemplateData] Where D_Type=0 And D_CategoryPath Like '" & Path & "%' And D_PageName='newslist'")
        Next
        Errstr = "<script>alert('删除成功!');location='Admin_NewsCategory.aspx?NID=" & NPID & "';</script>"
    End Sub


    Sub Edit()
        ' Each posted id has its own fields, N_Name_<id> and N_OrderID_<id>.
        N_ID = Split(YTGlobal.ReplaceTitle(Request.Form("N_ID")).Replace(" ", ""), ",")
        For Num As Integer = 0 To UBound(N_ID)
            ThisID = YTGlobal.Strint(N_ID(Num))
            Dim N_Name As String = YTGlobal.ReplaceTitle(Request.Form("N_Name_" & ThisID)).Replace("&nbsp;", "")
            Dim N_OrderID As Integer = YTGlobal.Strint(Request.Form("N_OrderID_" & ThisID))
            ' A zero id or an empty name stops processing; ids updated earlier in the loop stay
            ' updated.
            If ThisID = 0 OrElse N_Name = "" Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            Node = XMLDoc.DocumentElement.SelectSingleNode("newscategory[@t_id='" & ThisID & "']")
            If Node Is Nothing Then
                Node = Nothing
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            Dim Domain As Integer = Node.Attributes("t_pid").Value
            Node = Nothing
            ' The node's own id is excluded, so keeping its current name passes. The cached list
            ' is not refreshed inside the loop, so names are compared with their state before this
            ' request.
            If XMLDoc.DocumentElement.SelectSingleNode("newscategory[@t_id!='" & ThisID & "'][@t_pid='" & Domain & "'][@t_name='" & N_Name & "']") IsNot Nothing Then
                ' Unlike other failures, this alert shows the conflicting name and returns to the
                ' referring page.
                Errstr = "<script>alert('分类名" & Chr(-24144) & HttpUtility.JavaScriptStringEncode(N_Name) & Chr(-24143) & "重复！');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
                Exit Sub
            Else
                DbHelper.ExecuteNonQuery("UpDate [" & AppSettings("TablePrefix") & "NewsCategory] Set T_Name='" & Replace(N_Name, "'", "''") & "',T_OrderID=" & N_OrderID & " Where T_ID=" & ThisID)
            End If
        Next
        Errstr = "<script>alert('恭喜您！修改成功!');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
End Class
