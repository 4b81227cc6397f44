' Lists and deletes InfoReport rows whose Info row is not in the recycler (I_Mark below 2),
' optionally limited to a city path. Page_Load checks permission, runs Del for act=del, then
' builds the shared SqlStr join filter and stores the record count. bindData fetches one page
' through the YT_Page procedure with that same SqlStr. Del ends with a redirect to this page's
' bare URL, so no filters are carried over.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports VelroLor.Data
Imports VelroLor.Comm
Imports VelroLor.Comm.helper

Public Class Admin_InfoReportList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' WHERE clause set in Page_Load and reused by bindData; Del overwrites it but ends the
    ''' response before the list runs.
    ''' </summary>
    Private SqlStr As String

    Private CID As Integer
    Private CPath As String
    Private CPID As Integer
    Private CName As String
    Private CRootID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CPath = ""
        CName = ""
        ' CID and CPath are not read from the query string here. Only CheckLogin receives them,
        ' and the city filter below applies only if CID is above 0 afterwards.
        Admin.CheckLogin(CID, CPath)

        If Not Admin.CheckPermissions("41") Then
            Response.Write("您无权管理信息举报;")
            Response.End()
        End If

        Dim Act As String = YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower()

        Select Case Act
            Case "del"
                Del()
        End Select

        ' Joins each report to its Info row through R_Adid and skips reports whose Info row is
        ' recycled.
        SqlStr = "I_ID=R_Adid And I_Mark<2"
        If CID > 0 Then
            SqlStr = SqlStr & " And I_CityPath Like '" & CPath & "%'"
        End If

        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(I_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "InfoReport],[" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where " & SqlStr))

    End Sub

    Sub bindData(ByVal sender As Object, ByVal e As EventArgs)

        ' Using disposes the reader once DataBind has consumed it; SqlStr and RecordCount must
        ' already have been set by Page_Load.
        Using RDR As SqlDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", _
            New SqlParameter("@Fieldstr", "R_ID,I_Title,R_Adid,R_Text,R_IP,R_Date"), _
            New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "InfoReport],[" & ConfigurationManager.AppSettings("TablePrefix") & "Info]"), _
            New SqlParameter("@Where", SqlStr), _
            New SqlParameter("@Orderby", " Order By R_ID Desc"), _
            New SqlParameter("@pageSize", YTPage.PageSize), _
            New SqlParameter("@page", YTPage.CurrentPageIndex), _
           New SqlParameter("@Counts", YTPage.RecordCount))

            Admin_InfoReportList_Repeater.DataSource = RDR
            Admin_InfoReportList_Repeater.DataBind()
        End Using

    End Sub

    Sub Del()
        If Not Admin.CheckPermissions("41") Then
            Response.Write("您无权管理信息举报;")
            Response.End()
        End If

        Dim PDR As SqlDataReader

        ' Spaces are removed and each entry is rewritten by Strint. Any entry giving 0 ends the
        ' response without deleting or redirecting.
        Dim ID As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        Dim IDArr() As String = Split(ID, ",")
        Dim ReportIDstr As String = ""
        For n As Integer = 0 To UBound(IDArr)
            If YTGlobal.Strint(IDArr(n)) = 0 Then
                IDArr = Nothing
                Response.End()
            End If
            IDArr(n) = CStr(YTGlobal.Strint(IDArr(n)))
        Next
        ID = Join(IDArr, ",")
        IDArr = Nothing

        ' Only report IDs whose Info row is unrecycled and inside the city path come back, so a
        ' request cannot remove reports outside the list this page shows.
        SqlStr = "Select R_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "InfoReport],[" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_ID=R_Adid And I_Mark<2 And R_ID in (" & ID & ")"
        If CID > 0 Then
            SqlStr = SqlStr & " And I_CityPath Like '" & CPath & "%'"
        End If

        PDR = DbHelper.ExecuteReader(CommandType.Text, SqlStr)

        While PDR.Read
            ReportIDstr = ReportIDstr & "," & PDR("R_ID")
        End While
        PDR.Close()

        If ReportIDstr <> "" Then
            ' Mid drops the leading comma added by the loop, so ",4,9" becomes "4,9".
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "InfoReport] Where R_ID In (" & Mid(ReportIDstr, 2) & ")")

        End If
        Response.Write("<script>location='Admin_InfoReportList.aspx';</script>")
        Response.End()
    End Sub

End Class
