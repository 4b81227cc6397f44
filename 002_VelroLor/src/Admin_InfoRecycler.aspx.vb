' Lists, restores and permanently deletes Info rows held in the recycler (I_Mark above 1) for an
' admin. The list can be narrowed by city path, category path, top flag, bidding, poster type,
' user and title keyword. Page_Load reads the query string, builds Url from the same filters, and
' dispatches act=del or act=restore before any list query is built; both actions normally redirect
' to Url and end the response. Otherwise Page_Load composes the shared SqlStr WHERE clause and
' stores the record count, and bindData then pages rows with that same SqlStr through the YT_Page
' procedure.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports VelroLor.Data
Imports VelroLor.Comm
Imports VelroLor.Comm.helper

Public Class Admin_InfoRecycler
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' WHERE clause shared between Page_Load's count and bindData's page query; Del and Restore
    ''' overwrite it with their own statements, but only just before they end the response.
    ''' </summary>
    Private SqlStr As String
    ''' <summary>
    ''' Query string carrying the current filters, used as the redirect target after Del and Restore
    ''' and stored in PageUrl.
    ''' </summary>
    Private Url As String

    Private CID As Integer
    Private CPath As String
    Private CPID As Integer
    Private CName As String
    Private CRootID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CID = YTGlobal.Strint(Request.QueryString("CID"))
        CPath = ""
        CName = ""
        ' CPath starts empty and is handed to CheckCID with CID; every city filter below matches
        ' I_CityPath against whatever prefix it holds afterwards.
        YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)

        Admin.CheckLogin(CID, CPath)

        ' Listing accepts either permission code, and Del and Restore each check their own single
        ' code again.
        If Not Admin.CheckPermissions("33|34") Then
            Response.Write("您无权管理信息")
            Response.End()
        End If

        Dim TID As Integer = YTGlobal.Strint(Request.QueryString("TID"))
        Dim TPath As String = ""
        Dim TPID As Integer
        Dim TName As String = ""
        Dim TRootID As Integer
        YTGlobal.CheckTID(TID, TPath, TPID, TName, TRootID)

        Dim KeyWord As String = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        Dim BiddingValue, TopValue, IsUserValue As Object

        ' These are held as Object, so comparisons such as TopValue = 1 below are resolved at run
        ' time on the boxed integer.
        TopValue = YTGlobal.Strint(Request.QueryString("Top"))
        BiddingValue = YTGlobal.Strint(Request.QueryString("Bidding"))
        IsUserValue = YTGlobal.Strint(Request.QueryString("IsUser"))
        Dim UserID As Object = YTGlobal.Strint(Request.QueryString("UserID"))

        CityID.Value = CID
        TypeID.Value = TID

        ' Built before the act dispatch because Del and Restore redirect to it. With CID=5, TID=0
        ' and the other values at 0 it reads ?CID=5&TID=0&Top=0&Bidding=0&IsUser=0&UserID=0&Key=
        ' and the keyword is URL-encoded as GB2312.
        Url = "?CID=" & CID & "&TID=" & TID & "&Top=" & TopValue & "&Bidding=" & BiddingValue & "&IsUser=" & IsUserValue & "&UserID=" & UserID & "&Key=" & HttpUtility.UrlEncode(KeyWord, System.Text.Encoding.GetEncoding("GB2312"))

        Dim Act As String = YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower()

        ' Both actions normally finish with Response.End, so the list below is built only for
        ' plain views or when Del drops out early on a zero ID.
        Select Case Act
            Case "del"
                Del()
            Case "restore"
                Restore()
        End Select

        ' I_UserID=U_ID joins each Info row to its User row, and I_Mark>1 limits the list to
        ' recycled rows.
        SqlStr = "I_UserID=U_ID And I_Mark>1"
        If CID > 0 Then
            SqlStr = SqlStr & " And I_CityPath Like '" & CPath & "%'"

        End If
        If TID > 0 Then
            SqlStr = SqlStr & " And I_CategoryPath Like '" & TPath & "%'"
        End If
        If TopValue = 1 Then
            SqlStr = SqlStr & " And I_Top=1"
            Top.Checked = True
        End If
        If UserID > 0 Then
            SqlStr = SqlStr & " And I_UserID=" & UserID
        End If

        If BiddingValue = 1 Then
            SqlStr = SqlStr & " And I_Bidding>0"
            Bidding.Checked = True
        End If
        ' IsUser 1 keeps rows posted under user ID 1, and 2 keeps those with any higher user ID;
        ' other values add no condition.
        If IsUserValue = 1 Then
            SqlStr = SqlStr & " And I_UserID=1"
            IsUser.Items.FindByValue("1").Selected = True
        ElseIf IsUserValue = 2 Then
            SqlStr = SqlStr & " And I_UserID>1"
            IsUser.Items.FindByValue("2").Selected = True
        End If

        If KeyWord <> "" Then
            SqlStr = SqlStr & " And I_Title Like '%" & Replace(KeyWord, "'", "''") & "%'"

            Key.Text = KeyWord
        End If

        PageUrl.Value = Url

        ' The count uses the same joined tables and SqlStr as bindData, so the pager's total
        ' matches the rows it fetches.
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(I_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info],[" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where " & SqlStr))

    End Sub

    ''' <summary>
    ''' Reads one page with the SqlStr and RecordCount that Page_Load set, so it must run after
    ''' Page_Load. The reader is closed right after DataBind, once the repeater has read its rows.
    ''' </summary>
    Sub bindData(ByVal sender As Object, ByVal e As EventArgs)

        Admin_InfoRecycler_Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", _
            New SqlParameter("@Fieldstr", "I_ID,I_Title,I_Top,I_StopDate,I_Bidding,I_BiddingStopDate,I_PreviewPic,I_Pics,U_ID,U_UserName"), _
            New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "Info],[" & ConfigurationManager.AppSettings("TablePrefix") & "User]"), _
            New SqlParameter("@Where", SqlStr), _
            New SqlParameter("@Orderby", " Order By I_ID Desc"), _
            New SqlParameter("@pageSize", YTPage.PageSize), _
            New SqlParameter("@page", YTPage.CurrentPageIndex), _
           New SqlParameter("@Counts", YTPage.RecordCount))

        Admin_InfoRecycler_Repeater.DataBind()
        CType(Admin_InfoRecycler_Repeater.DataSource, IDataReader).Close()

    End Sub

    ''' <summary>
    ''' Permanently removes the selected recycled rows, their files via RanNumDelFile, their type-0
    ''' comments and their reports, then recounts U_Infos for the affected posters.
    ''' </summary>
    Sub Del()
        If Not Admin.CheckPermissions("34") Then
            Response.Write("您无权删除信息;")
            Response.End()
        End If

        Dim PDR As SqlDataReader

        ' Spaces are stripped, so " 3, 7" becomes "3,7". The loop rewrites each entry as its
        ' Strint value, and any entry giving 0 leaves through Exit Sub, which, unlike Restore,
        ' lets Page_Load go on to render the list.
        Dim ID As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        Dim IDArr() As String = Split(ID, ",")
        Dim Index As Integer = UBound(IDArr)
        Dim UserIDstr As String = ""
        For n As Integer = 0 To Index
            If YTGlobal.Strint(IDArr(n)) = 0 Then
                IDArr = Nothing
                Exit Sub
            End If
            IDArr(n) = CStr(YTGlobal.Strint(IDArr(n)))
        Next
        ID = Join(IDArr, ",")
        IDArr = Nothing

        SqlStr = "Select I_ID,I_RanNum,I_UserID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_Mark>1 And I_ID in (" & ID & ")"
        If CID > 0 Then
            SqlStr = SqlStr & " And I_CityPath Like '" & CPath & "%'"
        End If

        ' Only recycled IDs that exist and pass the city filter come back, so later deletes use this
        ' reduced list.
        PDR = DbHelper.ExecuteReader(CommandType.Text, SqlStr)

        ' Rebuilt from returned rows only. For rows (3, user 1) and (7, user 12), ID becomes
        ' ",3,7" and UserIDstr becomes ",12"; Mid(…, 2) later drops the leading comma. User 1 is
        ' left out of the recount.
        ID = ""
        While PDR.Read
            YTGlobal.RanNumDelFile(PDR("I_RanNum"))

            ID = ID & "," & PDR("I_ID")

            If PDR("I_UserID") > 1 Then
                UserIDstr = UserIDstr & "," & PDR("I_UserID")
            End If

        End While
        PDR.Close()

        If ID <> "" Then
            ID = Mid(ID, 2)

            ' Comments and reports are cleared with the same ID list; only comments with C_Type=0
            ' are removed here.
            DbHelper.ExecuteNonQuery("Delete [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_ID in (" & ID & ")")
            DbHelper.ExecuteNonQuery("Delete [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_Type=0 And C_ADID in (" & ID & ")")
            DbHelper.ExecuteNonQuery("Delete [" & ConfigurationManager.AppSettings("TablePrefix") & "InfoReport] Where R_ADID in (" & ID & ")")

            If UserIDstr <> "" Then
                UserIDstr = Mid(UserIDstr, 2)
                ' Runs after the delete, so each U_Infos is recounted from the Info rows that
                ' remain, whatever their I_Mark.
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_Infos=(Select Count(I_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_UserID=U_ID) Where U_ID in (" & UserIDstr & ")")
            End If
        End If
        Response.Write("<script>location='" & Url & "';</script>")
        Response.End()
    End Sub

    ''' <summary>
    ''' Takes the recycled mark off by subtracting 2, so I_Mark 2 becomes 0 and 3 becomes 1. The
    ''' I_Mark&gt;1 condition keeps a repeated restore from lowering a value again.
    ''' </summary>
    Sub Restore()
        If Not Admin.CheckPermissions("33") Then
            Response.Write("您无权还原信息！")
            Response.End()
        End If

        Dim ID As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))

        Dim IDArr() As String = Split(ID, ",")
        Dim Index As Integer = UBound(IDArr)
        For n As Integer = 0 To Index
            ' Any entry that Strint gives as 0 ends the response with nothing written, so no
            ' update and no redirect occur.
            If YTGlobal.Strint(IDArr(n)) = 0 Then
                IDArr = Nothing
                Response.End()
            End If
            IDArr(n) = CStr(YTGlobal.Strint(IDArr(n)))
        Next
        ID = Join(IDArr, ",")
        IDArr = Nothing

        SqlStr = "UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Set I_Mark=I_Mark-2 Where I_Mark>1 And I_ID in (" & ID & ")"
        If CID > 0 Then
            SqlStr = SqlStr & " And I_CityPath Like '" & CPath & "%'"
        End If
        DbHelper.ExecuteNonQuery(SqlStr)
        Response.Write("<script>location='" & Url & "';</script>")
        Response.End()
    End Sub

End Class
