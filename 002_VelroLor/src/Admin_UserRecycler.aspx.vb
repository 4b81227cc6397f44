' Manages the member recycle bin. It lists users whose U_Mark is above 1, excluding U_ID 1, and it
' can permanently delete chosen users with their related data or restore them by lowering their
' marks. Page_Load checks access and dispatches Del or Restore from the Act parameter; each of
' those ends the response with a redirect back to PageUrl. Otherwise Page_Load builds SqlStr and
' the record count that bindData uses for the paged query. Del and Restore each check their own
' permission code again before touching data.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Configuration
Imports System.Web
Imports System.Web.UI.WebControls
Imports VelroLor.Comm
Imports VelroLor.Data


Partial Class Admin_UserRecycler
    Inherits System.Web.UI.Page
    Public PageUrl As String
    Dim SqlStr As String
    Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Admin.CheckLogin()
        ' The page itself accepts the combined code "37|38"; Restore then requires 37 and Del
        ' requires 38.
        If Not Admin.CheckPermissions("37|38") Then
            Response.Write("您无权管理会员回收站！")
            Response.End()
        End If
        Dim Key As String = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        PageUrl = "?Key=" & HttpUtility.UrlEncode(Key, System.Text.Encoding.GetEncoding("GB2312"))
        If YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower() = "del" Then
            Del()
        End If
        If YTGlobal.ReplaceTitle(Request.QueryString("Act")).ToLower() = "restore" Then
            Restore()
        End If
        ' SqlStr here is a complete condition rather than an " And ..." suffix, so it follows
        ' Where directly and is passed as @Where unchanged.
        SqlStr = "U_ID>1 And U_Mark>1"
        If Key <> "" Then SqlStr = SqlStr & " And U_UserName Like '%" & Replace(Key, "'", "''") & "%'"
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(U_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where " & SqlStr))
    End Sub
    Sub bindData(ByVal sender As Object, ByVal e As EventArgs)
        Admin_UserRecycler_Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "U_ID,U_UserName,U_Virtual,U_LoginDate,U_LoginIP,U_RegDate"), New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "User]"), New SqlParameter("@Where", SqlStr), New SqlParameter("@Orderby", " Order By U_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        Admin_UserRecycler_Repeater.DataBind()
        CType(Admin_UserRecycler_Repeater.DataSource, IDataReader).Close()
    End Sub
    Sub Del()
        If Not Admin.CheckPermissions("38") Then
            Response.Write("您无权删除会员！")
            Response.End()
        End If
        ' Every token must be a nonzero integer according to Strint, or the response ends before
        ' any deletion.
        Dim tempstr As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID").ToString(), " ", ""))
        Dim arr() As String = Split(tempstr, ",")
        For i = 0 To UBound(arr)
            If YTGlobal.Strint(arr(i)) = 0 Then
                arr = Nothing
                Response.End()
            End If
        Next
        arr = Nothing

        Dim dr As SqlDataReader
        ' Collects the U_ID values of users actually found, for example ",5,9", which Mid below
        ' trims to "5,9". The file tied to each user's U_RanNum is removed as each row is read.
        Dim RanNumArr As String = ""
        dr = DbHelper.ExecuteReader(CommandType.Text, "Select U_RanNum,U_UserName,U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID in (" & tempstr & ")")
        While dr.Read()
            RanNumArr = RanNumArr & "," & dr("U_ID")
            YTGlobal.RanNumDelFile(dr("U_RanNum"))
        End While
        dr.Close()

        ' If none of the IDs exist, Del returns without redirecting, and Page_Load goes on to
        ' render the list.
        If RanNumArr = "" Then Exit Sub

        RanNumArr = Mid(RanNumArr, 2)
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID in (" & RanNumArr & ")")

        Admin.DelCom(RanNumArr, False)

        ' Related rows keyed by the same user IDs are removed next: favourites owned by these
        ' users and messages they received.
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Favorites] Where F_UserID in (" & RanNumArr & ")")
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Message] Where M_RUserID in (" & RanNumArr & ")")

        ' For each listing posted by these users, its type-0 comments and its I_RanNum files are
        ' removed first, because the comments are matched by I_ID. The Info rows themselves are
        ' deleted afterwards.
        dr = DbHelper.ExecuteReader(CommandType.Text, "Select I_RanNum,I_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_UserID in (" & RanNumArr & ")")
        While dr.Read()
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_Type=0 And C_Adid=" & dr("I_ID"))
            YTGlobal.RanNumDelFile(dr("I_RanNum"))
        End While
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_UserID in (" & RanNumArr & ")")
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Consume] Where C_UserID in (" & RanNumArr & ")")
        dr.Close()
        Response.Write("<script>location='" & PageUrl & "';</script>")
        Response.End()
    End Sub
    Sub Restore()
        If Not Admin.CheckPermissions("37") Then
            Response.Write("您无权还原会员！")
            Response.End()
        End If
        Dim tempstr As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        Dim arr() As String = Split(tempstr, ",")
        For i = 0 To UBound(arr)
            If YTGlobal.Strint(arr(i)) = 0 Then
                arr = Nothing
                Response.End()
            End If
        Next
        arr = Nothing
        ' Re-selecting with U_Mark>1 keeps only users still in the bin, so IDs that were already
        ' restored are not lowered a second time.
        Dim dr As SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, "Select U_Mark,U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_Mark>1 And U_ID in (" & tempstr & ")")
        tempstr = ""
        While dr.Read()
            tempstr = tempstr & "," & dr("U_ID")
        End While
        dr.Close()
        If tempstr <> "" Then
            tempstr = Mid(tempstr, 2)
            ' Each mark drops by 2; for example, a user with U_Mark 3 becomes 1. U_ComMark is
            ' lowered only when it is above 2, and a listing only when its I_Mark is above 1.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_Mark=U_Mark-2 Where U_ID in (" & tempstr & ")")
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComMark=U_ComMark-2 Where U_ComMark>2 And U_ID in (" & tempstr & ")")
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Set I_Mark=I_Mark-2 Where I_Mark>1 And I_UserID in (" & tempstr & ")")
        End If
        Response.Write("<script>location='" & PageUrl & "';</script>")
        Response.End()
    End Sub
End Class
