Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports VelroLor.Comm

Partial Public Class Admin_ComCategory
    Inherits System.Web.UI.Page

    Public ComID As Integer
    Public T As Integer
    Dim Errstr As String
    ''' <summary>
    ''' IDs parsed from a comma-separated request value by Edit and Del; for example "5, 8" becomes
    ''' {"5","8"} once spaces are removed.
    ''' </summary>
    Dim T_ID() As String
    Dim searchRows() As DataRow
    ''' <summary>
    ''' Edit and Del set this from each parsed ID; Add passes it to ExecuteNonQuery and then uses it
    ''' as the new row's T_ID when rewriting its path.
    ''' </summary>
    Dim ThisID As Integer
    ''' <summary>
    ''' Holds every category of this shop and type; Add, Edit and Del check IDs and names against
    ''' this in-memory copy, so it must be loaded before the action dispatch.
    ''' </summary>
    Dim Dt As DataTable
    Public TID As Integer

    ''' <summary>
    ''' TPath, TPID, TName and TRootID are passed to YTGlobal.CheckPID with TID; Add then relies on
    ''' TPath and TPID, and Del overwrites TPath and TPID with the values of each row it deletes.
    ''' </summary>
    Dim TPath As String = ""
    Dim TPID As Integer
    Dim TName As String = ""
    Dim TRootID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        TID = YTGlobal.Strint(Request.QueryString("TID"))
        Dim SubAct As String
        Dim dt_Category As DataTable
        Dim row As DataRow
        Admin.CheckLogin()
        If Not Admin.CheckPermissions("50|51") Then
            Response.Write("您无权管理商铺！")
            Response.End()
        End If

        ComID = YTGlobal.Strint(Request.QueryString("ComID"))
        ' An empty shop name means ComID matched no user, so the request stops before any category
        ' work.
        Navigation.Text = Convert.ToString(Data.DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComName From [" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "User] Where U_ID=" & ComID))
        If Navigation.Text = "" Then
            Response.Write("参数错误！")
            Response.End()
        End If

        T = YTGlobal.Strint(Request.QueryString("T"))
        ' Any value other than 0, 1 or 3 falls back to 0, so T=2 behaves like the product type,
        ' including in Del's table choice.
        If (T <> 0 AndAlso T <> 1 AndAlso T <> 3) Then
            T = 0
        End If
        Select Case T
            Case 1
                Navigation.Text += " &gt; <a href=""?ComID=" & ComID & "&T=1"">新闻分类</a>"
            Case 3
                Navigation.Text += " &gt; <a href=""?ComID=" & ComID & "&T=3"">相册分类</a>"
            Case Else
                Navigation.Text += " &gt; <a href=""?ComID=" & ComID & """>产品分类</a>"
        End Select
        ' Runs before the action dispatch so Add sees the parent's path and parent ID for the TID
        ' in the query string.
        YTGlobal.CheckPID(ComID, TID, TPath, TPID, TName, TRootID, T)
        SubAct = YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower

        Dt = Data.DbHelper.ExecuteDataset("Select T_ID,T_Name,T_PID,T_OrderID,T_Path From [" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "ComCategory] Where T_ComID=" & ComID & " And T_Type=" & T & " Order By T_OrderID").Tables(0)
        ' Any action writes its result script from Errstr and ends the response, so the listing
        ' below is never rendered for an action request.
        If SubAct <> "" Then
            Select Case SubAct
                Case "add"
                    Add()
                Case "edit"
                    Edit()
                Case "del"
                    Del()
            End Select
            T_ID = Nothing
            Dt.Dispose()
            Dt = Nothing

            Response.Write(Errstr)
            Response.End()
        End If
        ' Only direct children of TID are listed; Clone copies the schema without rows and
        ' ImportRow copies each match, so Dt can be disposed before binding.
        searchRows = Dt.Select("T_PID=" & TID)
        dt_Category = New DataTable
        dt_Category = Dt.Clone
        Dt.Dispose()
        Dt = Nothing
        For Each row In searchRows
            dt_Category.ImportRow(row)
        Next
        Repeater.DataSource = dt_Category
        Repeater.DataBind()
        dt_Category.Dispose()
        dt_Category = Nothing
    End Sub


    Sub Del()
        T_ID = Split(YTGlobal.ReplaceTitle(Request.QueryString("T_ID")).Replace(" ", ""), ",")
        Dim i As Integer = 0
        Dim Reader As SqlDataReader
        Dim tblName, FieldPrefix As String
        For i = 0 To UBound(T_ID)
            ThisID = YTGlobal.Strint(T_ID(i))
            ' Filtering on Dt limits deletion to categories of this shop and type; an unknown ID
            ' stops with an alert, but IDs earlier in the list are already deleted.
            searchRows = Dt.Select("t_id=" & ThisID)
            If searchRows.Length = 0 Then
                searchRows = Nothing
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            TPID = searchRows(0)("t_pid")
            TPath = searchRows(0)("t_path")
            searchRows = Nothing

            ' The prefix match removes the category and every category whose path starts with its
            ' path; for example, a path "3,7," also matches "3,7,12,".
            Data.DbHelper.ExecuteNonQuery("Delete From [" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "ComCategory] Where T_Path Like '" & TPath & "%'")

            ' T picks the content table and its column prefix: 0 gives Product/P, 1 gives News/N,
            ' and anything else gives Photos/P.
            If T = 0 Then
                FieldPrefix = "P"
                tblName = "Product"
            ElseIf T = 1 Then
                FieldPrefix = "N"
                tblName = "News"
            Else
                FieldPrefix = "P"
                tblName = "Photos"
            End If
            ' Each content item filed under the deleted path has YTGlobal.RanNumDelFile called
            ' with its _RanNum before the rows themselves are deleted.
            Reader = Data.DbHelper.ExecuteReader(CommandType.Text, "Select " & FieldPrefix & "_RanNum From [" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "Com" & tblName & "] Where " & FieldPrefix & "_ComCategoryPath Like '" & TPath & "%'")
            If Reader.HasRows Then
                While Reader.Read()
                    YTGlobal.RanNumDelFile(Reader(FieldPrefix & "_RanNum"))
                End While
                Data.DbHelper.ExecuteNonQuery("Delete From [" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "Com" & tblName & "] Where " & FieldPrefix & "_ComCategoryPath Like '" & TPath & "%'")
            End If
            Reader.Close()
        Next
        ' Redirects to the parent of the last category processed, since TPID holds the value from
        ' the final loop pass.
        Errstr = "<script>alert('删除成功!');location='Admin_ComCategory.aspx?ComID=" & ComID & "&T=" & T & "&TID=" & TPID & "';</script>"
    End Sub

    Sub Add()
        ' "&nbsp;" is stripped from the name; an empty name skips the insert but still redirects.
        Dim T_Name As String = YTGlobal.ReplaceTitle(Request.Form.Item("T_Name")).Replace("&nbsp;", "")
        Dim P_OrderID As Integer = YTGlobal.Strint(Request.Form.Item("T_OrderID"))

        If T_Name <> "" Then
            ' Skips the insert when a sibling under TID already has this name; QuoteLiteral
            ' doubles apostrophes so the DataTable filter parses names such as Bob's as 'Bob''s'.
            If Dt.Select("T_Name='" & QuoteLiteral(T_Name) & "' And T_PID=" & TID).Length = 0 Then
                Data.DbHelper.ExecuteNonQuery(ThisID, "Insert Into [" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "ComCategory] (T_Pid,T_Path,T_Name,T_OrderID,T_ComID,T_Type) values (" + TID.ToString + ",'" + QuoteLiteral(TPath) + "','" + QuoteLiteral(T_Name) + "'," + P_OrderID.ToString + "," + ComID.ToString + "," + T.ToString + ")")

                ' When TPID is 0, the path is rewritten as TPath followed by the new ID and a
                ' comma; otherwise the inserted TPath is kept.
                If TPID = 0 Then
                    Data.DbHelper.ExecuteNonQuery("UpDate [" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "ComCategory] Set T_Path='" & TPath & ThisID & ",' Where T_ID=" & ThisID)
                End If
            End If
        End If

        Errstr = "<script>location='" + HttpUtility.JavaScriptStringEncode(System.Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) + "';</script>"
    End Sub


    Sub Edit()
        ' Each posted ID has matching form fields T_Name_<id> and T_OrderID_<id>.
        T_ID = Split(YTGlobal.ReplaceTitle(Request.Form.Item("T_ID")).Replace(" ", ""), ",")
        Dim i As Integer = 0
        Dim P_Name As String
        Dim P_OrderID As Integer

        For i = 0 To UBound(T_ID)
            ThisID = YTGlobal.Strint(T_ID(i))
            P_Name = YTGlobal.ReplaceTitle(Request.Form.Item("T_Name_" & ThisID)).Replace("&nbsp;", "")
            P_OrderID = YTGlobal.Strint(Request.Form.Item("T_OrderID_" & ThisID))
            ' A zero ID, meaning a non-numeric entry, or an empty name aborts the loop; rows
            ' updated by earlier iterations stay changed.
            If ThisID = 0 OrElse P_Name = "" Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            searchRows = Dt.Select("t_id=" & ThisID)
            If searchRows.Length = 0 Then
                searchRows = Nothing
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            TPID = searchRows(0)("t_pid")
            searchRows = Nothing

            ' Looks for another category with the same parent and the same name, excluding the row
            ' being edited.
            searchRows = Dt.Select("t_id<>" & ThisID & " And t_pid=" & TPID & " And t_name='" & QuoteLiteral(P_Name) & "'")
            If searchRows.Length > 0 Then
                Errstr = "<script>alert('分类名" & Chr(-24144) & P_Name & Chr(-24143) & "重复！');location='" & HttpUtility.JavaScriptStringEncode(System.Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
                Exit Sub
            End If
            searchRows = Nothing
            Data.DbHelper.ExecuteNonQuery("UpDate [" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "ComCategory] Set T_Name='" & QuoteLiteral(P_Name) & "',T_OrderID=" & P_OrderID & " Where T_ID=" & ThisID)
        Next
        Errstr = "<script>alert('恭喜您！修改成功!');location='" + HttpUtility.JavaScriptStringEncode(System.Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) + "';</script>"
    End Sub

    ''' <summary>
    ''' Doubles single quotes for both SQL literals and DataTable filter expressions; Nothing yields
    ''' an empty string.
    ''' </summary>
    Private Shared Function QuoteLiteral(ByVal Value As String) As String
        If Value Is Nothing Then
            Return ""
        End If
        Return Value.Replace("'", "''")
    End Function
End Class
