' Lists comments attached to info records for a logged-in admin and lets the admin delete comments
' or set their mark. Page_Load checks login and permission, then fills the shared Url and SqlStr
' fields from the query string and the admin's session city scope. When an Act is given, it runs
' Save or Del, writes ErrStr and ends the response. Otherwise it counts matching rows, and
' bindData later reuses SqlStr to fetch one page of rows through the YT_Page procedure.
Imports System.Configuration
Imports System.Web
Imports VelroLor.Comm
Imports VelroLor.Data

Partial Class Admin_InfoCommentsList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds what Page_Load writes after an action: either error text or a script that sends the
    ''' browser back to Url.
    ''' </summary>
    Dim ErrStr As String
    Dim SqlStr As String
    ''' <summary>
    ''' The list address with the current UserID, Key and I_ID filters, so that an action returns to
    ''' the same filtered view.
    ''' </summary>
    Dim Url As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim IsSpider As Integer = 0
        Dim Menu As String = ",0,"
        Admin.CheckLogin(IsSpider, Menu)
        ' The combined code is checked here, and Del and Save each check their own single code
        ' again before changing anything.
        If Not Admin.CheckPermissions("32|39") Then
            Response.Write("您无权管理帮助中心！")
            Response.End()
        End If

        Dim Key As String = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        Dim _UserID As Integer = YTGlobal.Strint(Request.QueryString("UserID"))
        Dim I_ID As Integer = YTGlobal.Strint(Request.QueryString("I_ID"))
        ' For example, with no filters this gives
        ' "Admin_InfoCommentsList.aspx?UserID=0&Key=&I_ID=0".
        Url = "Admin_InfoCommentsList.aspx?UserID=" & _UserID & "&Key=" & HttpUtility.UrlEncode(Key, System.Text.Encoding.GetEncoding("GB2312")) & "&I_ID=" & I_ID
        Dim Act = YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower
        ' An action skips the listing: the response ends right after ErrStr is written.
        If Act <> "" Then
            Select Case Act
                Case "save"
                    Save()
                Case "del"
                    Del()
            End Select
            Response.Write(ErrStr)
            Response.End()
        End If
        S_Key.Text = Key
        ' Joins the three tables by C_UserID=U_ID and C_Adid=I_ID, and keeps only C_Type 0
        ' comments on info rows with I_Mark below 2.
        SqlStr = "I_Mark<2 And C_Type=0 And C_UserID=U_ID And C_Adid=I_ID"
        ' An admin whose session city id is above zero sees only info whose I_CityPath starts with
        ' the session city path.
        If YTGlobal.Strint(System.Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")) > 0 Then
            SqlStr &= " And I_CityPath Like '" & System.Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%'"
        End If
        If Key <> "" Then
            ' Doubling single quotes keeps the key inside the string literal.
            SqlStr &= " And C_Text Like '%" & Key.Replace("'", "''") & "%'"
        End If
        If _UserID > 0 Then
            SqlStr &= " And C_UserID=" & _UserID
        End If
        If I_ID > 0 Then
            SqlStr &= " And I_ID=" & I_ID
        End If
        PageUrl.Value = Url
        ' Counts over the same tables and SqlStr that bindData uses, so the pager's total agrees
        ' with the rows it pages through.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments],[" & ConfigurationManager.AppSettings("TablePrefix") & "User],[" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where " & SqlStr))
    End Sub
    ''' <summary>
    ''' Reads SqlStr and YTPage, so it must run after Page_Load has built them. Rows come newest
    ''' first by C_ID.
    ''' </summary>
    Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        Using Dr As SqlClient.SqlDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlClient.SqlParameter("@Fieldstr", "C_ID,C_UserID,C_Text,C_Date,C_IP,U_UserName,I_ID,I_Title,C_Mark"), New SqlClient.SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "Comments],[" & ConfigurationManager.AppSettings("TablePrefix") & "User],[" & ConfigurationManager.AppSettings("TablePrefix") & "Info]"), New SqlClient.SqlParameter("@Where", SqlStr), New SqlClient.SqlParameter("@Orderby", " Order By C_ID Desc"), New SqlClient.SqlParameter("@pageSize", YTPage.PageSize), New SqlClient.SqlParameter("@page", YTPage.CurrentPageIndex), New SqlClient.SqlParameter("@Counts", YTPage.RecordCount))
            InfoCommentsList_Repeater.DataSource = Dr
            InfoCommentsList_Repeater.DataBind()
        End Using
    End Sub
    Sub Del()
        If Not Admin.CheckPermissions("32") Then
            Response.Write("您无权删除信息评论！")
            Exit Sub
        End If
        ' The ids arrive as a comma-separated list in the query string, with spaces removed.
        Dim ID As String = YTGlobal.ReplaceTitle(Request.QueryString("ID")).Replace(" ", "")
        Dim Dr As SqlClient.SqlDataReader
        Dim IDArray() As String = Split(ID, ",")
        Dim IDList As New System.Text.StringBuilder()
        Dim i As Integer
        ' Rebuilds the list from the integer values, so "5, 7" becomes "5,7". Any element that
        ' Strint turns into 0 stops the delete and sets an error.
        For i = 0 To UBound(IDArray)
            Dim IDValue As Integer = YTGlobal.Strint(IDArray(i))
            If IDValue = 0 Then
                ErrStr = "参数错误"
                IDArray = Nothing
                Exit Sub
            End If
            If IDList.Length > 0 Then
                IDList.Append(",")
            End If
            IDList.Append(IDValue.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        ID = IDList.ToString()
        ' Selects the ids again under the same type, mark and city-path rules as the list, so only
        ' comments within the admin's scope are deleted.
        SqlStr = "Select C_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments],[" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_Mark<2 And C_Adid=I_ID And C_Type=0 And C_ID in (" & ID & ")"
        If YTGlobal.Strint(System.Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")) > 0 Then
            SqlStr &= " And I_CityPath Like '" & System.Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%'"
        End If
        ' Each id read back is added with a leading comma, which Substring(1) drops. If no row
        ' matched, nothing is deleted.
        ID = ""
        Dr = DbHelper.ExecuteReader(CommandType.Text, SqlStr)
        While Dr.Read
            ID &= "," & Dr("C_ID")
        End While
        Dr.Close()
        If ID <> "" Then
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_ID in (" & ID.Substring(1) & ")")
        End If
        ' Redirect script, written out by Page_Load.
        ErrStr = "<script>location='" & Url & "';</script>"
    End Sub
    Sub Save()
        If Not Admin.CheckPermissions("39") Then
            Response.Write("您无权审核信息评论！")
            Exit Sub
        End If
        ' Save takes its ids from the posted form, while Del takes them from the query string.
        Dim ID As String = YTGlobal.ReplaceTitle(Request.Form("ID")).Replace(" ", "")
        Dim Dr As SqlClient.SqlDataReader
        Dim Value As Integer
        Dim IDArray() As String = Split(ID, ",")
        Dim IDList As New System.Text.StringBuilder()
        Dim i As Integer
        For i = 0 To UBound(IDArray)
            Dim IDValue As Integer = YTGlobal.Strint(IDArray(i))
            If IDValue = 0 Then
                ErrStr = "参数错误"
                IDArray = Nothing
                Exit Sub
            End If
            If IDList.Length > 0 Then
                IDList.Append(",")
            End If
            IDList.Append(IDValue.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        ID = IDList.ToString()
        SqlStr = "Select C_ID,C_Mark From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments],[" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_Mark<2 And C_Adid=I_ID And C_Type=0 And C_ID in (" & ID & ")"
        If YTGlobal.Strint(System.Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")) > 0 Then
            SqlStr &= " And I_CityPath Like '" & System.Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%'"
        End If
        Dr = DbHelper.ExecuteReader(CommandType.Text, SqlStr)
        While Dr.Read
            ' Reads the posted field Mark_<C_ID> for each row. Any nonzero value becomes 1, so
            ' Mark_12=5 stores C_Mark=1, and a value Strint turns into 0 stores 0.
            Value = YTGlobal.Strint(Request.Form("Mark_" & Dr("C_ID")))
            If Value <> 0 Then
                Value = 1
            End If
            ' One update per row, issued while the reader is still open.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Set C_Mark=" & Value & " Where C_ID=" & Dr("C_ID"))
        End While
        Dr.Close()
        ' Redirect back to the filtered list once all rows are updated.
        ErrStr = "<script>location='" & Url & "';</script>"
    End Sub
End Class
