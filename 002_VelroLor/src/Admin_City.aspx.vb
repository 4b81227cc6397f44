Imports System.Xml
Imports System.Data
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VelroLor.Comm
Imports VelroLor.Data
Partial Public Class Admin_City : Inherits System.Web.UI.Page
    ''' <summary>
    ''' Cached city list as an XmlDocument of city elements with lower-case attributes. The listing
    ''' below reads it for the breadcrumb and the child rows, and it is set to Nothing once the page
    ''' has used it.
    ''' </summary>
    Private XMLDoc As XmlDocument = YTGlobal.LoadCacheList("City")
    ''' <summary>
    ''' These fields are shared by Page_Load and the three actions. Each action reuses Dr for its
    ''' reads and leaves its result script in Errstr, which Page_Load writes out. Del fills C_ID and
    ''' ThisID, and Edit stores each row's C_Path in the String field Path.
    ''' </summary>
    Dim Dr As System.Data.SqlClient.SqlDataReader, Errstr As String, C_ID(), Path As String, Node As XmlNode, Nodes As XmlNodeList, ThisID As Integer
    ''' <summary>
    ''' CID comes from the query string and is the city whose children are listed or added to. Add
    ''' writes the CPath and CRootID filled by CheckCID into the new row.
    ''' </summary>
    Dim TablePrefix As String = System.Configuration.ConfigurationManager.AppSettings("TablePrefix"), CID As Integer, CPath As String = "", CPID As Integer, CName As String = "", CRootID As Integer
    ''' <summary>
    ''' The page has two modes. If an Act parameter is present, it runs one action, rebuilds the
    ''' city cache, writes Errstr and ends the response. Otherwise it renders the breadcrumb and the
    ''' direct children of CID.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call Admin.CheckLogin(0, ",0,")
        If Admin.CheckPermissions("") = False Then
            Response.Write("您无权管理地区！")
            Exit Sub
        End If
        ' A CID of 0 selects the top level, so the listing shows rows whose c_pid is 0 and Add
        ' creates root cities.
        CID = YTGlobal.Strint(Request.QueryString("CID"))
        Call YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)
        ' Act is lowercased, so "Add" and "add" match the same case. An unrecognised value still
        ' goes through the cache rebuild and ends the response.
        Dim Act As String = YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower
        If Act <> "" Then
            Select Case Act
                Case "add"
                    Call Add()
                Case "edit"
                    Call Edit()
                Case "del"
                    Call Del()
            End Select
            ' The rebuild runs after every action, including one that stopped on a validation
            ' error. The City table is dumped back to XML in C_OrderID order.
            XMLDoc = Nothing
            YTGlobal.DataToXml("Select * From [" & TablePrefix & "City] Order By C_OrderID", "City", "CityList")
            C_ID = Nothing
            ' Every cache key containing "citysetting" adds its tail, from that match onward, to a
            ' comma list. For example, the key "x_citysetting_5" yields "citysetting_5", so rstr
            ' becomes "City,citysetting_5".
            Dim rstr As String = "City", cachestr As String = LCase(ConfigurationManager.AppSettings("CacheName") & "_citysetting"), myenumerator As IDictionaryEnumerator = HttpContext.Current.Cache.GetEnumerator(), i As Integer, carr() As String
            While myenumerator.MoveNext()
                i = InStr(myenumerator.Key.ToString.ToLower, "citysetting")
                If i > 0 Then
                    rstr = rstr & "," & Mid(myenumerator.Key.ToString, i)
                End If
            End While
            ' Each name in the list, including "City", is passed to RemoveCache, so the next
            ' request reloads these entries.
            carr = Split(rstr, ",")
            For i = 0 To UBound(carr)
                YTGlobal.RemoveCache(carr(i))
            Next
            carr = Nothing
            ' Response.End stops the page here, so an action request never renders the listing.
            Response.Write(Errstr)
            Response.End()
        End If
        ' This local array Path hides the String field of the same name. It is reused below for
        ' the web-setting parts.
        Dim NavStr As String = "", Path() As String = Split(CPath, ",")
        If CID > 0 Then
            ' Paths carry leading and trailing commas. For ",0,3,7," the split gives five items
            ' and this loop links items 2 and 3 (ids 3 and 7), skipping the empty ends and the
            ' leading 0.
            For i As Integer = 2 To UBound(Path) - 1
                NavStr = NavStr & " &gt; <a href=""?CID=" & Path(i) & """>"
                ' The id is looked up in the cached XML, so an id present in the path but absent
                ' from the cache has no node to read a name from.
                NavStr = NavStr & XMLDoc.DocumentElement.SelectSingleNode("city" & "[@c_id=" & Path(i) & "]").Attributes("c_name").Value
                NavStr = NavStr & "</a> "
            Next
            Path = Nothing
        End If
        Navigation.Text = NavStr
        ' These column names are the fields CityRepeater binds to. C_WebSet is spread across ten
        ' separate columns.
        Dim DT As New DataTable, Row As DataRow, HXNode As System.Xml.XmlNode
        DT.Columns.Add("C_ID")
        DT.Columns.Add("C_Name")
        DT.Columns.Add("C_Mark")
        DT.Columns.Add("C_OrderID")
        DT.Columns.Add("C_Domain")
        DT.Columns.Add("C_WebSet_0")
        DT.Columns.Add("C_WebSet_1")
        DT.Columns.Add("C_WebSet_2")
        DT.Columns.Add("C_WebSet_3")
        DT.Columns.Add("C_WebSet_4")
        DT.Columns.Add("C_WebSet_5")
        DT.Columns.Add("C_WebSet_6")
        DT.Columns.Add("C_WebSet_7")
        DT.Columns.Add("C_WebSet_8")
        DT.Columns.Add("C_WebSet_9")
        DT.Columns.Add("C_Template")
        DT.Columns.Add("C_Zm")
        DT.Columns.Add("C_Hot")
        DT.Columns.Add("C_IndexTemplate")
        DT.Columns.Add("C_Color")
        ' Only direct children of CID are listed, in the cache's C_OrderID order.
        For Each HXNode In XMLDoc.DocumentElement.SelectNodes("city" & "[@c_pid=" & CID & "]")
            Row = DT.NewRow
            Row("C_ID") = HXNode.Attributes("c_id").Value
            Row("C_Name") = HXNode.Attributes("c_name").Value
            Row("C_Mark") = HXNode.Attributes("c_mark").Value
            Row("C_OrderID") = HXNode.Attributes("c_orderid").Value
            Row("C_Domain") = HXNode.Attributes("c_domain").Value
            ' Nine extra pipes guarantee at least ten items. "a|b" becomes eleven items with 2 to
            ' 9 empty, and an empty c_webset gives ten empty items.
            Path = Split(HXNode.Attributes("c_webset").Value & "|||||||||", "|")
            Row("C_WebSet_0") = Path(0)
            Row("C_WebSet_1") = Path(1)
            Row("C_WebSet_2") = Path(2)
            Row("C_WebSet_3") = Path(3)
            Row("C_WebSet_4") = Path(4)
            Row("C_WebSet_5") = Path(5)
            Row("C_WebSet_6") = Path(6)
            Row("C_WebSet_7") = Path(7)
            Row("C_WebSet_8") = Path(8)
            Row("C_WebSet_9") = Path(9)
            Row("C_Template") = HXNode.Attributes("c_template").Value
            Row("C_Zm") = HXNode.Attributes("c_zm").Value
            Row("C_Hot") = HXNode.Attributes("c_hot").Value
            Row("C_IndexTemplate") = HXNode.Attributes("c_indextemplate").Value
            Row("C_Color") = HXNode.Attributes("c_color").Value
            DT.Rows.Add(Row)
            Row = Nothing : Path = Nothing
        Next
        CityRepeater.DataSource = DT
        CityRepeater.DataBind() : DT.Clear()
        XMLDoc = Nothing
    End Sub
    ''' <summary>
    ''' Adds one child city under CID. It validates the name, both templates, sibling name
    ''' uniqueness and domain uniqueness before inserting, then fixes the new row's path and root.
    ''' </summary>
    Sub Add()
        ' Here Path is a local String that holds the domain inherited from the parent, not a tree
        ' path. &nbsp; is stripped from the name, and domain, colour and Zm are lowercased.
        Dim Name As String = YTGlobal.ReplaceTitle(Request.Form("C_Name")).Replace("&nbsp;", ""), oID As Integer = YTGlobal.Strint(Request.Form("C_OrderID")), Path As String = "", Templates As Integer = YTGlobal.Strint(Request.Form("C_Template_0")), IndexTemplates As Integer = YTGlobal.Strint(Request.Form("C_IndexTemplate_0")), Color As String = LCase(YTGlobal.ReplaceTitle(Request.Form("C_Color"))), Marks As Integer = YTGlobal.Strint(Request.Form("C_Mark")), Hots As Integer = YTGlobal.Strint(Request.Form("C_Hot")), Domain As String = LCase(YTGlobal.ReplaceTitle(Request.Form("C_Domain"))), ZPath As String = LCase(YTGlobal.ReplaceTitle(Request.Form("C_Zm")))
        ' This rejection writes its script directly and leaves Errstr empty. Page_Load still
        ' rebuilds the cache afterwards.
        If Name = "" Then
            Response.Write("<script>alert('非法提交');history.go(-1);</script>")
            Exit Sub
        End If
        Dim NewID As Integer
        Dim DT As XmlDocument = YTGlobal.LoadCacheList("template")
        ' Template ids of 0 or less are accepted as none. Positive ids must exist in the cached
        ' template list with t_type 0.
        If Templates > 0 Then
            If DT.DocumentElement.SelectSingleNode("template" & "[@t_id='" & Templates & "' and @t_type='0']") Is Nothing Then
                DT = Nothing
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
        End If
        If IndexTemplates > 0 Then
            If DT.DocumentElement.SelectSingleNode("template" & "[@t_id='" & IndexTemplates & "' and @t_type='0']") Is Nothing Then
                DT = Nothing
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
        End If
        ' A name only has to be unique among children of the same parent, so two parents may each
        ' have a city with that name.
        If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Top 1 C_ID From [" & TablePrefix & "City] Where C_PID=" & CID & " And C_Name='" & SqlQuote(Name) & "'")) > 0 Then
            DT = Nothing
            Errstr = "<script>alert('地区名重复!');history.go(-1);</script>"
            Exit Sub
        End If
        ' An explicit domain must be unique across the whole table. When the domain is left empty
        ' under a parent, the parent's own domain is stored as C_PDomain, or failing that the
        ' parent's inherited C_PDomain. For example, parent c_domain "" and c_pdomain "bj" gives
        ' "bj".
        If Domain <> "" Then
            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Top 1 C_ID From [" & TablePrefix & "City] Where C_Domain='" & SqlQuote(Domain) & "'")) > 0 Then
                DT = Nothing
                Errstr = "<script>alert('域名重复!');history.go(-1);</script>"
                Exit Sub
            End If
        Else
            If CID > 0 Then
                Dr = DbHelper.ExecuteReader(CommandType.Text, "Select Top 1 C_ID,c_domain,c_pdomain From [" & TablePrefix & "City] Where C_ID=" & CID)
                Dr.Read()
                If Dr("c_domain") <> "" Then
                    Path = Dr("c_domain") & ""
                Else
                    Path = Dr("c_pdomain") & ""
                End If
                Dr.Close()
            End If
        End If
        ' The ten C_WebSet_n fields are joined with a leading pipe that Mid(WebSet, 2) drops. The
        ' positions match the split done in the listing.
        Dim WebSet As String = "", i As Integer
        For i = 0 To 9
            WebSet = WebSet & "|" & YTGlobal.ReplaceTitle(Request.Form("C_WebSet_" & i))
        Next
        ' The row is inserted with the parent's path, because the new id is not yet known. NewID
        ' is passed to this call and is then used as the new row's id below.
        DbHelper.ExecuteNonQuery(NewID, "Insert Into [" & TablePrefix & "City] (C_Pid,C_Path,C_Name,C_OrderID,C_RootID,C_Template,C_IndexTemplate,C_Mark,C_WebSet,C_Domain,C_PDomain,C_Zm,C_Hot,C_Color) values (" & CID & ",'" & SqlQuote(CPath) & "','" & SqlQuote(Name) & "'," & oID & "," & CRootID & "," & Templates & "," & IndexTemplates & "," & Marks & ",'" & SqlQuote(Mid(WebSet, 2)) & "','" & SqlQuote(Domain) & "','" & SqlQuote(Path) & "','" & SqlQuote(ZPath) & "'," & Hots & ",'" & SqlQuote(Color) & "')")
        ' The path becomes the parent path plus id and comma, so parent ",0,3," with new id 12
        ' gives ",0,3,12,". The breadcrumb and all LIKE prefix queries depend on this shape.
        DbHelper.ExecuteNonQuery("UpDate [" & TablePrefix & "City] Set C_Path='" & CPath & NewID & ",' Where C_ID=" & NewID)
        ' A top-level city becomes its own root. Children keep the CRootID inserted above.
        If CID = 0 Then
            DbHelper.ExecuteNonQuery("UpDate [" & TablePrefix & "City] Set C_RootID=" & NewID & " Where C_ID=" & NewID)
        End If
        ' On success the browser returns to the referring page. The referrer is JavaScript-encoded
        ' into the string literal.
        Errstr = "<script>location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
        DT = Nothing
    End Sub
    ''' <summary>
    ''' Saves a whole grid of rows at once. Each field is posted once per row and matched by
    ''' position, except Mark and Hot, which are named per row id. The loop stops at the first bad
    ''' row, and rows before it stay saved.
    ''' </summary>
    Sub Edit()
        Dim DT As XmlDocument = YTGlobal.LoadCacheList("template")
        Dim RowID As Integer, Name As String, oID As Integer, Domain As String, OldDomain As String, PDomain As String, Templates As Integer, IndexTemplates As Integer, WebSet As String, Marks As Integer, Hots As Integer, Pid As Integer, Zm As String, Color As String
        ' Request.Form joins repeated C_ID values with commas, so the split length is the row
        ' count. i runs from 1 and i - 1 indexes each field's value array.
        For i As Double = 1 To Val(Split(Request.Form("C_ID").ToString, ",").Length) Step 1
            RowID = YTGlobal.Strint(Request.Form.GetValues("C_ID")(i - 1))
            Name = YTGlobal.ReplaceTitle(Request.Form.GetValues("C_Name")(i - 1)).Replace("&nbsp;", "")
            oID = YTGlobal.Strint(Request.Form.GetValues("C_OrderID")(i - 1))
            Domain = LCase(YTGlobal.ReplaceTitle(Request.Form.GetValues("C_Domain")(i - 1)))
            Templates = YTGlobal.Strint(Request.Form.GetValues("C_Template")(i - 1))
            IndexTemplates = YTGlobal.Strint(Request.Form.GetValues("C_IndexTemplate")(i - 1))
            Marks = YTGlobal.Strint(Request.Form("C_Mark_" & RowID))
            Hots = YTGlobal.Strint(Request.Form("C_Hot_" & RowID))
            Zm = LCase(YTGlobal.ReplaceTitle(Request.Form.GetValues("C_Zm")(i - 1)))
            Color = LCase(YTGlobal.ReplaceTitle(Request.Form.GetValues("C_Color")(i - 1)))
            ' PDomain is reset for each row. If the domain is unchanged, it later takes the stored
            ' C_PDomain.
            PDomain = ""
            If Name = "" Then
                DT = Nothing
                Errstr = "<script>alert('非法提交1');history.go(-1);</script>"
                Exit Sub
            End If
            ' These checks mirror Add. The numbered messages tell which check rejected the row.
            If Templates > 0 Then
                If DT.DocumentElement.SelectSingleNode("template" & "[@t_id='" & Templates & "' and @t_type='0']") Is Nothing Then
                    DT = Nothing
                    Errstr = "<script>alert('非法提交2');history.go(-1);</script>"
                    Exit Sub
                End If
            End If
            If IndexTemplates > 0 Then
                If DT.DocumentElement.SelectSingleNode("template" & "[@t_id='" & IndexTemplates & "' and @t_type='0']") Is Nothing Then
                    DT = Nothing
                    Errstr = "<script>alert('非法提交3');history.go(-1);</script>"
                    Exit Sub
                End If
            End If
            ' Loads the row's stored parent, domains and path. A row id that no longer exists
            ' aborts the batch.
            Dr = DbHelper.ExecuteReader(CommandType.Text, "Select C_ID,C_Pid,C_Path,C_RootID,C_PDomain,C_Domain From [" & TablePrefix & "City] Where C_ID=" & RowID)
            If Dr.HasRows = True AndAlso Dr.Read() Then
                Pid = Dr("c_pid")
                PDomain = Dr("c_pdomain") & ""
                OldDomain = Dr("c_domain") & ""
                Path = Dr("C_Path")
                Dr.Close()
            Else
                Dr.Close()
                DT = Nothing
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            ' The sibling name check excludes the row itself, so saving an unchanged name passes.
            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select C_ID From [" & TablePrefix & "City] Where C_ID<>" & RowID & " And c_pid=" & Pid & " And C_Name='" & SqlQuote(Name) & "'")) > 0 Then
                DT = Nothing
                Errstr = "<script>alert('地区名重复!');history.go(-1);</script>"
                Exit Sub
            End If
            ' Walks the ancestors from nearest to top. For ",0,3,7,12," UBound is 5, so the loop
            ' visits items 3 and 2 (ids 7 and 3), skipping the row itself and the leading 0.
            Dim APath() As String = Split(Path, ","), i2 As Object
            For i2 = UBound(APath) - 2 To 2 Step -1
                ' The row is refused only when an ancestor has C_Mark 0 and the new Marks differs
                ' from it. Setting 0 under a disabled ancestor passes. This exit writes directly
                ' instead of setting Errstr.
                If DbHelper.ExecuteScalar(CommandType.Text, "Select C_Mark From [" & TablePrefix & "City] Where C_ID=" & APath(i2)) <> Marks And DbHelper.ExecuteScalar(CommandType.Text, "Select C_Mark From [" & TablePrefix & "City] Where C_ID=" & APath(i2)) = 0 Then
                    Response.Write("<script>alert('上级地区未开启，下级不能开启!');history.go(-1);</script>")
                    Exit Sub
                End If
            Next
            ' A domain change is passed on to descendants that inherited the old value through
            ' C_PDomain. When the domain is unchanged, nothing below runs.
            If OldDomain <> Domain Then
                If Domain <> "" Then
                    If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select C_ID From [" & TablePrefix & "City] Where C_ID<>" & RowID & " And C_Domain='" & SqlQuote(Domain) & "'")) > 0 Then
                        DT = Nothing
                        Errstr = "<script>alert('域名重复!');history.go(-1);</script>"
                        Exit Sub
                    End If
                    ' If the row had a domain, every row carrying it as C_PDomain is switched,
                    ' without a path limit. Otherwise, rows in this subtree that shared the row's
                    ' inherited domain are switched.
                    If OldDomain <> "" Then
                        DbHelper.ExecuteNonQuery("UpDate [" & TablePrefix & "City] Set C_PDomain='" & SqlQuote(Domain) & "' Where C_PDomain='" & SqlQuote(OldDomain) & "'")
                    Else
                        DbHelper.ExecuteNonQuery("UpDate [" & TablePrefix & "City] Set C_PDomain='" & SqlQuote(Domain) & "' Where C_PDomain='" & SqlQuote(PDomain) & "' And C_Path Like '" & SqlQuote(Path) & "%'")
                    End If
                    ' A row with its own domain stores an empty C_PDomain.
                    PDomain = ""
                Else
                    ' When a domain is cleared, the row and its descendants fall back to the
                    ' parent's domain. For example, clearing "sh" under parent domain "cn" makes
                    ' rows holding "sh" hold "cn", and top-level rows fall back to empty.
                    If Pid > 0 Then
                        Dr = DbHelper.ExecuteReader(CommandType.Text, "Select c_domain,c_pdomain From [" & TablePrefix & "City] Where C_ID=" & Pid)
                        Dr.Read()
                        If Dr("c_domain") & "" <> "" Then
                            PDomain = Dr("c_domain") & ""
                        Else
                            PDomain = Dr("c_pdomain") & ""
                        End If
                        Dr.Close()
                        DbHelper.ExecuteNonQuery("UpDate [" & TablePrefix & "City] Set C_PDomain='" & SqlQuote(PDomain) & "' Where C_PDomain='" & SqlQuote(OldDomain) & "' And C_Path Like '" & SqlQuote(Path) & "%'")
                    Else
                        DbHelper.ExecuteNonQuery("UpDate [" & TablePrefix & "City] Set C_PDomain='' Where C_Path Like '" & SqlQuote(Path) & "%'")
                    End If
                End If
            End If
            ' WebSet is rebuilt from each C_WebSet_j array at the current row's position.
            WebSet = ""
            For j As Integer = 0 To 9
                WebSet = WebSet & "|" & YTGlobal.ReplaceTitle(Request.Form.GetValues("C_WebSet_" & j)(i - 1))
            Next
            WebSet = Mid(WebSet, 2)
            DbHelper.ExecuteNonQuery("UpDate [" & TablePrefix & "City] Set C_OrderID=" & oID & ",C_Name='" & SqlQuote(Name) & "',C_Domain='" & SqlQuote(Domain) & "',C_PDomain='" & SqlQuote(PDomain) & "',C_Template=" & Templates & ",C_IndexTemplate=" & IndexTemplates & ",C_WebSet='" & SqlQuote(WebSet) & "',C_Mark=" & Marks & ",C_Hot=" & Hots & ",C_Zm='" & SqlQuote(Zm) & "',C_Color='" & SqlQuote(Color) & "' Where C_ID=" & RowID)
            ' C_Mark cascades to every row whose path contains ",id,", which means the whole
            ' subtree. Top-level rows are excluded by C_PID<>0.
            DbHelper.ExecuteNonQuery("UpDate [" & TablePrefix & "City] Set C_Mark=" & Marks & " Where C_PID<>0 And C_Path Like '%," & RowID & ",%'")
        Next
        DT = Nothing
        ' The success script is set only after every posted row has been saved.
        Errstr = "<script>alert('恭喜您！修改成功!');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
    ''' <summary>
    ''' Deletes each comma-separated id from the query string, after spaces are removed. It takes
    ''' the id's whole subtree and all content, files, comments, admins and messages tied to those
    ''' paths.
    ''' </summary>
    Sub Del()
        C_ID = Split(YTGlobal.ReplaceTitle(Request.QueryString("C_ID")).Replace(" ", ""), ",")
        Dim Path As String
        Dim Pid As Integer
        For i As Integer = 0 To UBound(C_ID)
            ThisID = YTGlobal.Strint(C_ID(i))
            ' An unknown id aborts the loop, and ids processed before it remain deleted.
            Dr = DbHelper.ExecuteReader(CommandType.Text, "Select c_pid,c_path From [" & TablePrefix & "City] Where C_ID=" & ThisID)
            If Dr.HasRows = False Then
                Dr.Close()
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            Dr.Read()
            Pid = Dr("c_pid")
            Path = Dr("c_path")
            Dr.Close()
            ' The prefix keeps its trailing comma, so ",0,3," matches ",0,3,7," but not ",0,31,".
            DbHelper.ExecuteNonQuery("Delete From [" & TablePrefix & "City] Where C_Path Like '" & Path & "%'")
            ' Info ids and file keys are read before the Info rows are deleted, so their type-0
            ' comments and files can be removed first.
            Dr = DbHelper.ExecuteReader(CommandType.Text, "Select I_RanNum,I_ID From [" & TablePrefix & "Info] Where I_CityPath Like '" & Path & "%'")
            While Dr.Read
                DbHelper.ExecuteNonQuery("Delete From [" & TablePrefix & "Comments] Where C_Type=0 And C_Adid=" & Dr("I_ID"))
                YTGlobal.RanNumDelFile(Dr("I_RanNum"))
            End While
            Dr.Close()
            DbHelper.ExecuteNonQuery("Delete From [" & TablePrefix & "Info] Where I_CityPath Like '" & Path & "%'")
            ' News is handled like Info, except its comments are deleted with C_Type 1.
            Dr = DbHelper.ExecuteReader(CommandType.Text, "Select N_RanNum,N_ID From [" & TablePrefix & "News] Where N_CityPath Like '" & Path & "%'")
            While Dr.Read
                DbHelper.ExecuteNonQuery("Delete From [" & TablePrefix & "Comments] Where C_Type=1 And C_Adid=" & Dr("N_ID"))
                YTGlobal.RanNumDelFile(Dr("N_RanNum"))
            End While
            Dr.Close()
            DbHelper.ExecuteNonQuery("Delete From [" & TablePrefix & "News] Where N_CityPath Like '" & Path & "%'")
            ' Ads and links have no comments, so only their files are removed before the rows.
            Dr = DbHelper.ExecuteReader(CommandType.Text, "Select A_RanNum From [" & TablePrefix & "Ad] Where A_CityPath Like '" & Path & "%'")
            While Dr.Read
                YTGlobal.RanNumDelFile(Dr("A_RanNum"))
            End While
            Dr.Close()
            DbHelper.ExecuteNonQuery("Delete From [" & TablePrefix & "Ad] Where A_CityPath Like '" & Path & "%'")
            Dr = DbHelper.ExecuteReader(CommandType.Text, "Select L_RanNum From [" & TablePrefix & "Link] Where L_CityPath Like '" & Path & "%'")
            While Dr.Read
                YTGlobal.RanNumDelFile(Dr("L_RanNum"))
            End While
            Dr.Close()
            DbHelper.ExecuteNonQuery("Delete From [" & TablePrefix & "Link] Where L_CityPath Like '" & Path & "%'")
            ' Messages belonging to admins in the subtree are deleted before the admins
            ' themselves.
            Dr = DbHelper.ExecuteReader(CommandType.Text, "Select A_ID From [" & TablePrefix & "Admin] Where A_CityPath Like '" & Path & "%'")
            While Dr.Read
                DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Message] Where M_AdminID=" & Dr("A_ID"), Nothing)
            End While
            Dr.Close()
            DbHelper.ExecuteNonQuery("Delete From [" & TablePrefix & "Admin] Where A_CityPath Like '" & Path & "%'")
        Next
        ' The browser is sent to the listing of the parent of the last id processed.
        Errstr = "<script>location='?CID=" & Pid & "';</script>"
    End Sub
    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a T-SQL string literal, for example O'Neil
    ''' becomes O''Neil. Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlQuote(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Return Value.Replace("'", "''")
    End Function
End Class
