imports system.Web.UI
Imports system.Web.UI.WebControls
Imports VelroLor.Comm
Imports Microsoft.VisualBasic
Imports System.data
Imports System
Imports VelroLor.Data
Imports System.data.Sqlclient
Imports System.Configuration

Partial Class _UserCenter_ComNewsList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' ComID is the logged-in user's ID taken from the session, and every query here filters on it
    ''' (N_ComID, U_ID), so a user only lists or deletes news rows of their own shop.
    ''' </summary>
    Public ComID As Integer
    Public Key As String
    ''' <summary>
    ''' URL patterns for the markup, built in Page_Load. {0} marks where a news ID goes, and
    ''' {tid}/{key} mark where a category ID and search key go.
    ''' </summary>
    Public ShowUrl, DelUrl, EditUrl, KeyUrl As String
    ''' <summary>
    ''' Page_Load builds this SQL filter and bindData reuses it, so Page_Load has to run before the
    ''' repeater is bound.
    ''' </summary>
    Dim Where As String

    ''' <summary>
    ''' TID comes from the query string. TPath, TPID, TName and TRootID are handed to checkPID along
    ''' with it, and TPath is later used as the category path prefix.
    ''' </summary>
    Public TID As Integer
    Dim TPath As String = ""
    Dim TPID As Integer
    Dim TName As String = ""
    Dim TRootID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        checkLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/") & "'</script>")
        ComID = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        Dim dtCheck As DataTable
        ' Rows(0) assumes a User row exists for ComID. If U_ComMark is 0, the page writes an alert
        ' and redirect to ComEdit.aspx, and Response.End stops the rest of the page.
        dtCheck = DbHelper.ExecuteDataset("Select U_ComMark,U_ComDomain,U_ComDomainStopDate,U_ComDomainMark From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID).Tables(0)
        If dtCheck.Rows(0).Item("U_ComMark") = 0 Then
            dtCheck.Clear()
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If

        Dim ComDomain As String = dtCheck.Rows(0).Item("U_ComDomain").ToString
        Dim ComDomainStopDate As String = dtCheck.Rows(0).Item("U_ComDomainStopDate").ToString
        Dim ComDomainMark As String = dtCheck.Rows(0).Item("U_ComDomainMark").ToString
        dtCheck.Clear()

        ' Deletion runs before the list is built. On success Del ends the response itself, so the
        ' list is never counted or bound in that request.
        If Not Request.QueryString("act") Is Nothing Then
            If Request.QueryString("act").ToLower = "del" Then
                Del()
            End If
        End If

        TID = Strint(Request.QueryString("TID"))        '栏目ID
        checkPID(ComID, TID, TPath, TPID, TName, TRootID, 1)

        Key = ReplaceTitle(Request.QueryString("key"))
        Where = "N_ComID=" & ComID
        ' TPath is used as a Like prefix, so any news whose N_ComCategoryPath starts with it
        ' matches, not only exact matches.
        If TID > 0 Then
            Where &= " And N_ComCategoryPath Like '" & TPath & "%'"
        End If
        If Key <> "" Then
            ' A key that Strint reads as positive also matches by ID. For example, "25" gives
            ' N_Title Like '%25%' Or N_ID=25, while "abc" matches titles only. Single quotes are
            ' doubled either way.
            If Strint(Key) > 0 Then
                Where &= " And (N_Title Like '%" & Key.Replace("'", "''") & "%' Or N_ID=" & Strint(Key) & ")"
            Else
                Where &= " And N_Title Like '%" & Key.Replace("'", "''") & "%'"
            End If
        End If

        ' The hint text is set only after Where is built, so it shows in the search box but never
        ' enters the filter.
        If Key = "" Then
            key = "请输入ID或关键词均可搜索"
        End If
        Dim tp As Template = New Template
        tp.TID = TID
        tp.TPath = TPath
        tp.TPID = TPID
        tp.TName = TName
        tp.TRootID = TRootID
        ' FormatComUrl gets one comma-joined string: domain, stop date, domain mark, 0, and the
        ' News.aspx?id={0} pattern.
        ShowUrl = FormatComUrl(ComDomain & "," & ComDomainStopDate & "," & ComDomainMark & ",0,News.aspx?id={0}")
        ' Every "0" character in the PageLink result becomes "{0}", so the news ID lands in the
        ' tid parameter, which is the one Del reads.
        DelUrl = YTGlobal.PageLink("ComNewsList.aspx?tid=0&act=del").Replace("0", "{0}")
        EditUrl = YTGlobal.PageLink("ComNews.aspx?id=0").Replace("0", "{0}")
        KeyUrl = YTGlobal.PageLink("ComNewsList.aspx?Tid=0&Key={key}").Replace("0", "{tid}")
        ' The count uses the same Where as the page query. bindData passes it to YT_Page as
        ' @Counts.
        YTPage.RecordCount = DbHelper.ExecuteScalar(CommandType.Text, "Select Count(N_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Where " & Where)
        
    End Sub

    ''' <summary>
    ''' Pages through ComNews with the YT_Page stored procedure, using the shared Where, newest N_ID
    ''' first, and the pager's page size and index.
    ''' </summary>
    Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sdr As SqlClient.SqlDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", _
                    New System.Data.SqlClient.SqlParameter("@Fieldstr", "N_ID,N_Title"),
                    New System.Data.SqlClient.SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews]"),
                    New System.Data.SqlClient.SqlParameter("@Where", Where),
                    New System.Data.SqlClient.SqlParameter("@Orderby", " Order By N_ID Desc"),
                    New System.Data.SqlClient.SqlParameter("@pageSize", YTPage.PageSize),
                    New System.Data.SqlClient.SqlParameter("@page", YTPage.CurrentPageIndex),
                    New System.Data.SqlClient.SqlParameter("@Counts", YTPage.RecordCount))
        ' The reader is closed in Finally, so it is released even if DataBind throws.
        Try
            ComNews_Repeater.DataSource = sdr
            ComNews_Repeater.DataBind()
        Finally
            sdr.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Takes a comma-separated ID list from the TID query parameter with spaces removed. If any
    ''' item gives 0 from Strint, it returns silently and deletes nothing: "3,7" proceeds, "3,x"
    ''' exits.
    ''' </summary>
    Sub Del()
        Dim ThisID As String = ReplaceTitle(Replace(Request.QueryString("TID")," ",""))
        If ThisID = "" Then Exit Sub
        Dim arrID() As String
        arrID = Split(ThisID, ",")
        For i As Integer = 0 To UBound(arrID)
            If Strint(arrID(i)) = 0 Then
                arrID = Nothing
                Exit Sub
            End If
        Next
        arrID = Nothing

        Dim sdr As SqlClient.SqlDataReader
        ' Each matching row's N_RanNum goes to RanNumDelFile before the rows are deleted. After
        ' the Delete, those numbers could no longer be read.
        sdr = DbHelper.ExecuteReader(CommandType.Text, "Select N_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Where N_ID in (" & ThisID & ") And N_ComID=" & ComID)
        Do While sdr.Read()
            RanNumDelFile(sdr("N_RanNum"))
        Loop
        sdr.Close()

        ' N_ComID=ComID keeps IDs belonging to other shops out of both the file cleanup and the
        ' delete.
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Where N_ID in (" & ThisID & ") And N_ComID=" & ComID)
        Response.Write("<script>alert('删除成功！');location='ComNewsList.aspx';</script>")
        Response.End()
    End Sub
End Class
