' Lists coupons for administrators and deletes them. Rows are always limited to owners whose
' U_ComCityPath starts with CPath, and can be narrowed further by the ComID, Tj and key query
' values. Page_Load builds a Where string whose pieces each begin with " And ". It handles
' act=del, which ends the response, and stores the filtered total in YTPage.RecordCount. bindData
' reuses the Where field that Page_Load left, so it has to run after Page_Load in the same
' request.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports system.web
Imports system.web.httpcontext
Imports system.web.httpserverutility
Imports system.web.security
Imports VelroLor.Comm
Imports VelroLor.Data
Partial Class Admin_ComCouponsList
    Inherits System.Web.UI.Page
    Public ComID As Integer
    Private Where As String
    Private CID As Integer
    Private CPath As String = ""
    Private CPID As Integer
    Private CName As String = ""
    Private CRootID As Integer
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CID = YTGlobal.Strint(Request.QueryString("CID"))
        YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)
        ' CPath is passed here, and every query below matches U_ComCityPath against it as a
        ' prefix.
        Admin.CheckLogin(CID, CPath)
        If Admin.CheckPermissions("50|51") = False Then
            Response.Write("您无权管理商铺优惠券！")
            Response.End()
        End If
        ComID = YTGlobal.Strint(Request.QueryString("ComID"))
        If ComID>0 Then
            Navigation.Text = Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComName From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID))
            ' Convert.ToString turns both Nothing and DBNull into "", so a ComID with no user ends
            ' the page here.
            If Navigation.Text = "" Then
                Response.Write("参数错误！")
                Response.End()
            End If
        End If
        ' A successful delete ends the response, so the filter and count code below does not run.
        If YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower = "del" Then Del()
        Key.Text =  YTGlobal.ReplaceTitle(Request.QueryString("key"))
        Where=""
        If ComID>0 Then Where &= " And C_ComID="& ComID
        If YTGlobal.Strint(Request.QueryString("Tj"))=1 Then
            Where &= " And C_TJ=1"
            Tj.Checked=True
        End If
        If not Key.Text = "" And Not Key.Text = "请输入ID或关键词均可搜索" Then
            Dim KeyLiteral As String = Key.Text.Replace("'", "''")
            ' A key with a positive Strint result matches either the title or the ID. For example,
            ' key 12 gives C_Title Like '%12%' Or C_ID=12.
            If yTGlobal.Strint(Key.Text) > 0 Then
                Where &= " And (C_Title Like '%" & KeyLiteral & "%' Or C_ID=" & YTGlobal.Strint(Key.Text) & ")"
            Else
                Where &= " And C_Title Like '%" & KeyLiteral & "%'"
            End If
        Else
            ' The placeholder is put back when the box is empty, and the check above skips it as a
            ' search term.
            Key.Text = "请输入ID或关键词均可搜索"
        End If
        ' Mid(Where, 6) removes the first " And ", which is five characters long. For example, "
        ' And C_ComID=7" becomes "Where C_ComID=7".
        If Not Where = "" Then Where = "Where " & Mid(Where, 6)
        ' Mid(Where, 7) removes "Where ", so the same conditions follow the join and city prefix
        ' after " And ".
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons],[" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=C_ComID And U_ComCityPath Like '" & CPath & "%'" & CStr(IIf(Where = "", "", " And " & Mid(Where, 7)))))
    End Sub
    Public Sub bindData(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' This turns "Where X" back into " And X", because the stored procedure's @Where already
        ' begins with the join condition.
        If Not Where = "" Then Where = " And " & Mid(Where, 7)

        Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", _
            New SqlParameter("@Fieldstr", "C_ID,C_Title,U_ComName,C_ComID"), _
            New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons],[" & ConfigurationManager.AppSettings("TablePrefix") & "User]"), _
            New SqlParameter("@Where", "U_ID=C_ComID And U_ComCityPath Like '" & CPath & "%'" & Where), _
            New SqlParameter("@Orderby", " Order By C_ID Desc"), _
            New SqlParameter("@pageSize", YTPage.PageSize), _
            New SqlParameter("@page", YTPage.CurrentPageIndex), _
            New SqlParameter("@Counts", YTPage.RecordCount))
        Repeater.DataBind()
        ' The data source is a live reader, so it is closed only after DataBind has read it.
        CType(Repeater.DataSource, IDataReader).Close()
    End Sub

    Public Sub Del()
        Dim PID, IDArr() As String, I As Integer
        PID = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID")," ",""))
        If PID = "" Then Exit Sub
        IDArr = Split(PID, ",")
        For I = 0 To UBound(IDArr)
            ' If any item gives 0, nothing is deleted at all. For example, "3,x" deletes neither
            ' row.
            If YTGlobal.Strint(IDArr(I)) = 0 Then
                IDArr = Nothing
                Exit Sub
            End If
            IDArr(I) = CStr(YTGlobal.Strint(IDArr(I)))
        Next
        PID = Join(IDArr, ",")
        IDArr = Nothing
        Dim rs As SqlDataReader
        rs = CType(DbHelper.ExecuteReader(CommandType.Text, "Select C_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] Where C_ID in (" & PID & ")"), SqlDataReader)
        ' Each coupon's files are removed through its C_RanNum before the rows go, because those
        ' values cannot be read after the delete.
        While rs.Read
            YTGlobal.RanNumDelFile(rs("C_RanNum"))
        end While
        rs.close

        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] Where C_ID in (" & PID & ")")
        Response.Write("<script>alert('删除成功！');location='Admin_ComCouponsList.aspx?ComID=" & ComID & "';</script>")
        Response.End()
    End Sub
End Class
