Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data
Partial Public Class Admin_ComMenu
    Inherits System.Web.UI.Page
    Public ComID As Integer
    Dim Errstr, T_ID() As String, searchRows() As DataRow, ThisID As Integer
    Dim Dt As DataTable
    Public TID As Integer
    Dim TPath As String = "", TPID As Integer, TName As String = "", TRootID As Integer


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' TID is the parent category: its direct children are listed, and Add inserts new
        ' categories under it.
        TID = YTGlobal.Strint(Request.QueryString("TID"))
        Admin.CheckLogin()
        If Not Admin.CheckPermissions("50|51") Then
            Response.Write("您无权管理商铺！")
            Response.End()
        End If
        ComID = YTGlobal.Strint(Request.QueryString("ComID"))
        Dim Act As String
        ' The shop-name lookup also checks that ComID exists. An empty result (no such user, or a
        ' blank name) stops the page.
        Navigation.Text = Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComName From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID))
        If Navigation.Text = "" Then
            Response.Write("参数错误！")
            Response.End()
        End If
        ' TPath and TPID are passed to YTGlobal.CheckPID here before Add reads them. Add uses
        ' TPath as the new row's path and TPID to decide whether to rewrite that path.
        YTGlobal.CheckPID(ComID, TID, TPath, TPID, TName, TRootID, 2)
        Act = YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower
        ' Dt holds every type-2 category of this shop, ordered by T_OrderID. It is loaded before
        ' the action dispatch because Del checks each submitted ID against it.
        Dt = DbHelper.ExecuteDataset("Select T_ID,T_Name,T_PID,T_OrderID,T_Path,T_Target,T_Selcoltype,T_Url From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Where T_ComID=" & ComID & " And T_Type=2 Order By T_OrderID").Tables(0)
        ' Any non-empty Act, even an unknown one, writes Errstr and ends the response, so the list
        ' binding below runs only when Act is empty.
        Select Case Act
            Case Is <> ""
                Select Case Act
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
        End Select
        Dim ResultTable As DataTable, SourceRow As DataRow
        ' Only the direct children of TID are kept. For example, TID=4 keeps the rows whose T_PID
        ' is 4.
        searchRows = Dt.[Select]("T_PID=" & TID)
        ResultTable = New DataTable()
        ' Clone copies only the schema. ImportRow then copies each matched row into the result,
        ' and that table is what gets bound.
        ResultTable = Dt.Clone()
        Dt.Dispose()
        Dt = Nothing
        For Each SourceRow In searchRows
            ResultTable.ImportRow(SourceRow)
        Next
        Repeater.DataSource = ResultTable
        Repeater.DataBind()
        ResultTable.Dispose()
        ResultTable = Nothing
    End Sub
    Sub Del()
        ' Spaces are removed and the comma list is split, so "3, 7" gives the two IDs 3 and 7.
        T_ID = Split(YTGlobal.ReplaceTitle(Request.QueryString("T_ID")).Replace(" ", ""), ",")
        For i As Integer = 0 To UBound(T_ID)
            ThisID = YTGlobal.Strint(T_ID(i))
            ' An ID not found in Dt (that is, not a type-2 category of this shop) aborts with an
            ' error script. IDs earlier in the list have already been deleted by then.
            If Dt.Select("t_id=" & ThisID).Length = 0 Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            ' The match is on T_Path containing ",ID,", so a category goes together with every row
            ' whose path includes it. For example, the path ",3,7," is matched when deleting 3 and
            ' also when deleting 7.
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Where T_Path Like '%," & ThisID & ",%'")
        Next
        Errstr = "<script>alert('删除成功!');location='Admin_ComMenu.aspx?ComID=" & ComID & "';</script>"
    End Sub
    Sub Add()
        Dim T_Name As String = YTGlobal.ReplaceTitle(Request.Form("T_Name")).Replace("&nbsp;", "")
        ' The target is stored only as _self or _blank. Any other input, including empty, becomes
        ' _blank.
        Dim T_Target As String = IIf(YTGlobal.ReplaceTitle(Request.Form("T_Target")).Replace("&nbsp;", "").ToLower = "_self", "_self", "_blank")
        Dim T_SelColType As String = YTGlobal.ReplaceTitle(Request.Form("T_Selcoltype")).Replace("&nbsp;", "")
        Dim T_OrderID As Integer = YTGlobal.Strint(Request.Form("T_OrderID"))
        Dim T_Url As String
        ' Known column types get a fixed page URL with a {#comid#} placeholder. Anything else is
        ' stored as type "0" with the URL taken from the form.
        Select Case T_SelColType
            Case "index"
                T_Url = "index.aspx?comid={#comid#}"
            Case "product"
                T_Url = "productlist.aspx?comid={#comid#}"
            Case "news"
                T_Url = "newslist.aspx?comid={#comid#}"
            Case "coupons"
                T_Url = "couponslist.aspx?comid={#comid#}"
            Case "comments"
                T_Url = "comments.aspx?comid={#comid#}"
            Case "message"
                T_Url = "message.aspx?comid={#comid#}"
            Case "photos"
                T_Url = "photoslist.aspx?comid={#comid#}"
            Case "about"
                T_Url = "about.aspx?comid={#comid#}"
            Case "contact"
                T_Url = "contact.aspx?comid={#comid#}"
            Case Else
                T_SelColType = "0"
                T_Url = YTGlobal.ReplaceTitle(Request.Form("T_Url")).Replace("&nbsp;", "")
        End Select
        ' A blank name inserts nothing, but the referrer redirect is still written.
        If T_Name <> "" Then
            ' The insert and SCOPE_IDENTITY run in one batch, so the reader's single value is the
            ' new T_ID.
            Dim Reader As IDataReader = DbHelper.ExecuteReader(CommandType.Text, "Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] (T_Pid,T_Path,T_Name,T_OrderID,T_ComID,T_Type,T_Target,T_SelcolType,T_Url) values (" & TID & ",@T_Path,@T_Name," & T_OrderID & "," & ComID & ",2,@T_Target,@T_SelcolType,@T_Url);Select Convert(int,SCOPE_IDENTITY())", New SqlParameter("@T_Path", TPath), New SqlParameter("@T_Name", T_Name), New SqlParameter("@T_Target", T_Target), New SqlParameter("@T_SelcolType", T_SelColType), New SqlParameter("@T_Url", T_Url))
            If Reader.Read() Then ThisID = Convert.ToInt32(Reader(0))
            Reader.Close()
            ' When TPID is 0, the new row's path becomes TPath followed by its own ID and a comma.
            ' For example, TPath "," and new ID 9 give ",9,".
            If TPID = 0 Then
                ExecuteText("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Set T_Path=@T_Path Where T_ID=" & ThisID, New SqlParameter("@T_Path", TPath & ThisID & ","))
            End If
        End If
        ' JavaScriptStringEncode keeps the referrer from breaking out of the quoted script string.
        Errstr = "<script>location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
    Sub Edit()
        Dim T_OrderID As Integer, T_Target As String, T_Name As String, T_Url As String, T_SelColType As String
        ' Each submitted ID reads its own suffixed fields. For example, ID 12 reads T_Name_12,
        ' T_Target_12, T_Selcoltype_12, T_OrderID_12 and T_Url_12.
        T_ID = Split(YTGlobal.ReplaceTitle(Request.Form("T_ID")).Replace(" ", ""), ",")
        For i As Integer = 0 To UBound(T_ID)
            ThisID = YTGlobal.Strint(T_ID(i))
            T_Name = YTGlobal.ReplaceTitle(Request.Form("T_Name_" & ThisID)).Replace("&nbsp;", "")
            T_Target = IIf(YTGlobal.ReplaceTitle(Request.Form("T_Target_" & ThisID)).Replace("&nbsp;", "").ToLower = "_self", "_self", "_blank")
            T_SelColType = YTGlobal.ReplaceTitle(Request.Form("T_Selcoltype_" & ThisID)).Replace("&nbsp;", "")
            T_OrderID = YTGlobal.Strint(Request.Form("T_OrderID_" & ThisID))
            Select Case T_SelColType
                Case "index"
                    T_Url = "index.aspx?comid={#comid#}"
                Case "product"
                    T_Url = "productlist.aspx?comid={#comid#}"
                Case "news"
                    T_Url = "newslist.aspx?comid={#comid#}"
                Case "coupons"
                    T_Url = "couponslist.aspx?comid={#comid#}"
                Case "comments"
                    T_Url = "comments.aspx?comid={#comid#}"
                Case "message"
                    T_Url = "message.aspx?comid={#comid#}"
                Case "photos"
                    T_Url = "photoslist.aspx?comid={#comid#}"
                Case "about"
                    T_Url = "about.aspx?comid={#comid#}"
                Case "contact"
                    T_Url = "contact.aspx?comid={#comid#}"
                Case Else
                    T_SelColType = "0"
                    T_Url = YTGlobal.ReplaceTitle(Request.Form("T_Url_" & ThisID)).Replace("&nbsp;", "")
            End Select
            ' A row with an empty name is skipped. The T_ComID condition means an ID belonging to
            ' another shop updates no row.
            If T_Name <> "" Then
                ExecuteText("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Set T_Name=@T_Name,T_OrderID=" & T_OrderID & ",T_Target=@T_Target,T_Selcoltype=@T_Selcoltype,T_Url=@T_Url Where T_ComID=" & ComID & " And T_ID=" & ThisID, New SqlParameter("@T_Name", T_Name), New SqlParameter("@T_Target", T_Target), New SqlParameter("@T_Selcoltype", T_SelColType), New SqlParameter("@T_Url", T_Url))
            End If
        Next
        Errstr = "<script>alert('恭喜您！修改成功!');location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
    ''' <summary>
    ''' Runs a parameterised statement through ExecuteReader and closes the reader straight away,
    ''' since no rows are read.
    ''' </summary>
    Private Shared Sub ExecuteText(ByVal Sql As String, ByVal ParamArray Parms() As SqlParameter)
        Dim Reader As IDataReader = DbHelper.ExecuteReader(CommandType.Text, Sql, Parms)
        Reader.Close()
    End Sub


End Class
