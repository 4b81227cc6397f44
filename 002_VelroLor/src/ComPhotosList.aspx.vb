Option Explicit On

Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data

Public Class _UserCenter_ComPhotosList
    Inherits System.Web.UI.Page

    Public ComID As Integer, Key As String, ShowUrl As String, DelUrl As String, EditUrl As String, KeyUrl As String, TID As Integer, TPID As Integer, TRootID As Integer
    ''' <summary>
    ''' Where is built in Page_Load and reused by both the count query and bindData, so bindData
    ''' relies on Page_Load having run first.
    ''' </summary>
    Dim Where As String
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CheckLogin("<script>location='" & System.Configuration.ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/") & "'</script>")
        ComID = Strint(Session(System.Configuration.ConfigurationManager.AppSettings("CacheName") & "_UserID"))

        Dim dt As DataTable = DbHelper.ExecuteDataset("Select U_ComMark,U_ComDomain,U_ComDomainStopDate,U_ComDomainMark From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID).Tables(0)
        If dt.Rows(0).Item("U_ComMark") = 0 Then
            dt.Clear()

            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & PageLink("ComEdit.aspx") & "';</script>")

            Response.End()
        Else
            Dim ComDomain As String = dt.Rows(0)("U_ComDomain").ToString
            Dim ComDomainStopDate As String = dt.Rows(0)("U_ComDomainStopDate").ToString
            Dim ComDomainMark As String = dt.Rows(0)("U_ComDomainMark").ToString
            dt.Clear()

            ' A delete runs before the listing; Del ends the response only after it deletes, and
            ' it returns normally on an empty or invalid ID list, so the list is still shown then.
            If Not Request.QueryString("act") Is Nothing Then
                Select Case Request.QueryString("act").ToLower
                    Case "del"
                        Del()
                End Select
            End If

            Dim TName As String = "", TPath As String = ""
            TID = Strint(Request.QueryString("TID"))
            CheckPID(ComID, TID, TPath, TPID, TName, TRootID, 3)
            Key = ReplaceTitle(Request.QueryString("key"))
            Where = "P_ComID=" & ComID
            ' Filtering by path prefix includes photos in all subcategories of TID.
            If TID > 0 Then Where += " And P_ComCategoryPath Like '" & TPath & "%'"
            If Key <> "" Then
                Dim KeyText As String = QuoteText(Key)
                ' A numeric key also matches by ID, so "15" finds titles containing 15 or P_ID=15.
                If Strint(Key) > 0 Then Where += " And (P_Title Like '%" & KeyText & "%' Or P_ID=" & Strint(Key) & ")" Else Where += " And P_Title Like '%" & KeyText & "%'"
            End If
            ' The prompt text is set after Where is built, so it never affects the filter.
            If Key = "" Then Key = "请输入ID或关键词均可搜索"
            ShowUrl = FormatComUrl(ComDomain & "," & ComDomainStopDate & "," & ComDomainMark & ",0,Photos.aspx?id={0}")
            ' Replace turns every "0" in PageLink's result into "{0}"; here id=0 becomes id={0}.
            DelUrl = PageLink("ComPhotosList.aspx?id=0&act=del").Replace("0", "{0}")
            EditUrl = PageLink("ComPhotos.aspx?id=0").Replace("0", "{0}")
            KeyUrl = PageLink("ComPhotosList.aspx?Tid=0&Key={key}").Replace("0", "{tid}")
            ' The total uses the same Where and is also passed to YT_Page as @Counts.
            YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(P_ID) From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where " & Where))
        End If
    End Sub
    ''' <summary>
    ''' One page is fetched through the YT_Page stored procedure, newest P_ID first, using YTPage's
    ''' page size and index; Using closes the reader after binding.
    ''' </summary>
    Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        Using reader As SqlClient.SqlDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlClient.SqlParameter("@Fieldstr", "P_ID,P_Title,P_Pic"), New SqlClient.SqlParameter("@tblName", "[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos]"), New SqlClient.SqlParameter("@Where", Where), New SqlClient.SqlParameter("@Orderby", " Order By P_ID Desc"), New SqlClient.SqlParameter("@pageSize", YTPage.PageSize), New SqlClient.SqlParameter("@page", YTPage.CurrentPageIndex), New SqlClient.SqlParameter("@Counts", YTPage.RecordCount))
            ComPhotos_Repeater.DataSource = reader
            ComPhotos_Repeater.DataBind()
        End Using
    End Sub

    ''' <summary>
    ''' Any entry that Strint turns into 0 cancels the whole delete silently, and the others are
    ''' rewritten as plain integers before joining, so the IN list holds only numbers.
    ''' </summary>
    Sub Del()

        Dim ID As String = ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        If ID = "" Then Exit Sub
        Dim ArrID() As String = Split(ID, ",")
        Dim II As Integer
        For II = 0 To UBound(ArrID)
            If Strint(ArrID(II)) = 0 Then
                ArrID = Nothing
                Exit Sub
            End If
            ArrID(II) = CStr(Strint(ArrID(II)))
        Next
        ID = Join(ArrID, ",")
        ArrID = Nothing

        '删除队列图片库的判断
        Dim reader As SqlClient.SqlDataReader
        ' Both this query and the delete are limited to P_ComID=ComID, and the files are removed
        ' through RanNumDelFile before the rows are deleted.
        reader = DbHelper.ExecuteReader(CommandType.Text, "Select P_RanNum From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where P_ID in (" & ID & ") And P_ComID=" & ComID)
        Do While reader.Read
            RanNumDelFile(reader("P_RanNum"))
        Loop
        reader.Close()

        DbHelper.ExecuteNonQuery("Delete From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where P_ID in (" & ID & ") And P_ComID=" & ComID)
        Response.Write("<script>alert('删除成功！');location='ComPhotosList.aspx';</script>")
        Response.End()

    End Sub

    ''' <summary>
    ''' Doubles apostrophes for use inside SQL string literals and returns "" for Nothing.
    ''' </summary>
    Private Shared Function QuoteText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function


End Class
