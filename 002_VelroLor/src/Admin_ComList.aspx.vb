Imports Microsoft.VisualBasic
Imports System.Web.Security
Imports System.Configuration
Imports System.Web.HttpContext
Imports System.Web
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Data

Partial Public Class Admin_ComList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Lists shops for admins. Page_Load checks the login scoped by the CID region and permission
    ''' "50|51", and may run Del. It then builds a WHERE fragment in SqlStr from region path,
    ''' industry path, shop mark, domain status and name keyword, and stores the matching count in
    ''' YTPage.RecordCount. bindData passes the same SqlStr, page size and page index to the YT_Page
    ''' stored procedure and binds the reader to the repeater, so SqlStr and RecordCount must be set
    ''' before it runs.
    ''' </summary>
    Public PageUrl As String
    Private SqlStr As String
    Private CID As Integer
    Private CPath As String = ""
    Private CPID As Integer
    Private CName As String = ""
    Private CRootID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CID = Strint(Request.QueryString("CID"))
        YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)
        Admin.CheckLogin(CID, CPath)
        If Admin.CheckPermissions("50|51") = False Then
            Response.Write("您无权管理商铺！")
            Response.End()
        End If

        Dim IID As Integer
        Dim IPath, IName, Key1 As String, ComDomainMarkValue, ComMarkValue, IPID, IRootID As Integer

        ComMarkValue = Strint(Request.QueryString("ComMark"))
        Key1 = ReplaceTitle(Request.QueryString("Key"))
        ComDomainMarkValue = Strint(Request.QueryString("ComDomainMark"))

        ' Keeps the current filters so Del can return to the same view. It is built before Del
        ' runs because Del redirects to it, and the keyword is URL-encoded as GB2312.
        PageUrl = "?ComMark=" & ComMarkValue & "&ComDomainMark=" & ComDomainMarkValue & "&Key=" & System.Web.HttpUtility.UrlEncode(Key1, System.Text.Encoding.GetEncoding("GB2312"))

        If ReplaceTitle(Request.QueryString("Act")).ToLower = "del" Then
            Call Del()
        End If
        ComMark.SelectedValue = ComMarkValue
        ComDomainMark.SelectedValue = ComDomainMarkValue
        Key.Text = Key1
        ' The base filter leaves out rows with U_ID 0 and 1.
        SqlStr = "U_ID>1"
        IID = Strint(Request.QueryString("IID"))
        IPath = "" : IName = ""
        CheckIID(IID, IPath, IPID, IName, IRootID)
        IndustryID.Value = IID

        ' Prefix LIKE matching selects every row whose stored path starts with the chosen path.
        If CID > 0 Then
            SqlStr = SqlStr & " And U_ComCityPath Like '" & CPath & "%'"
        End If

        If IID > 0 Then
            SqlStr = SqlStr & " And U_ComIndustryPath Like '" & IPath & "%'"
        End If

        ' Mark 1 or 2 filters on that value; any other value shows both.
        If ComMarkValue = 1 Then
            SqlStr = SqlStr & " And U_ComMark=1"
        ElseIf ComMarkValue = 2 Then
            SqlStr = SqlStr & " And U_ComMark=2"
        Else
            SqlStr = SqlStr & " And U_ComMark<3 And U_ComMark>0"
        End If

        ' Domain status 1 means a domain with mark 0 that has not expired, 2 means mark 1 and not
        ' expired, and 3 means an expired stop date. Any other value adds no domain filter.
        If ComDomainMarkValue = 1 Then
            SqlStr = SqlStr & " And U_ComDomain<>'' And U_ComDomainMark=0 And U_ComDomainStopdate>='" & CDate(Today) & "'"
        ElseIf ComDomainMarkValue = 2 Then
            SqlStr = SqlStr & " And U_ComDomain<>'' And U_ComDomainMark=1 And U_ComDomainStopdate>='" & CDate(Today) & "'"
        ElseIf ComDomainMarkValue = 3 Then
            SqlStr = SqlStr & " And U_ComDomain<>'' And U_ComDomainStopdate<'" & CDate(Today) & "'"
        End If

        If Key1 <> "" Then SqlStr = SqlStr & " And U_ComName Like '%" & Key1 & "%'"

        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(U_ID) From " & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User Where " & SqlStr))

    End Sub

    Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        Using Reader As IDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlClient.SqlParameter("@Fieldstr", "U_ID,U_UserName,U_ComMark,U_ComName,U_ComRegDate,U_ComDomain,U_ComDomainStopDate,U_ComDomainMark"), New SqlClient.SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "User]"), New SqlClient.SqlParameter("@Where", SqlStr), New SqlClient.SqlParameter("@Orderby", " Order By U_ID Desc"), New SqlClient.SqlParameter("@pageSize", YTPage.PageSize), New SqlClient.SqlParameter("@page", YTPage.CurrentPageIndex), New SqlClient.SqlParameter("@Counts", YTPage.RecordCount))
            Me.Admin_ComList_Repeater.DataSource = Reader
            Admin_ComList_Repeater.DataBind()
        End Using
    End Sub

    ''' <summary>
    ''' Checks the narrower permission "51" on top of the page check.
    ''' </summary>
    Sub Del()
        Dim ID, IDArray() As String
        Dim T1 As Integer
        If Admin.CheckPermissions("51") = False Then
            Response.Write("您无权删除商铺！")
            Exit Sub
        End If


        ' Spaces are removed and the list is split on commas. Any entry Strint maps to 0 ends the
        ' response with nothing updated; the rest are rewritten as integer text, so "5, 7" becomes
        ' "5,7".
        ID = ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        IDArray = Split(ID, ",")
        For T1 = 0 To UBound(IDArray)
            If Strint(IDArray(T1)) = 0 Then
                IDArray = Nothing
                Response.End()
            Else
                IDArray(T1) = CStr(Strint(IDArray(T1)))
            End If
        Next
        ID = Join(IDArray, ",")
        ' Adding 2 moves marks 1 and 2 to 3 and 4, outside the 1–2 range that this list and the
        ' edit page select, so rows are hidden rather than removed.
        DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComMark=U_ComMark+2 Where U_ID in (" & ID & ")")
        Response.Write("<script>location='" & PageUrl & "';</script>")
        Response.End()
    End Sub



End Class
