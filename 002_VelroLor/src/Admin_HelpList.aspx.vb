' Pages and filters help entries for an admin and deletes selected ones. Page_Load builds SqlStr
' from the city path, category and keyword filters. It uses that string with a Where prefix to
' count records, then strips the prefix. bindData then sends the bare condition, with YTPage
' paging values, to the YT_Page stored procedure. Del deletes entries limited to the city path and
' calls RanNumDelFile for each matched entry before removing the rows.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web.UI.WebControls
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Configuration

Partial Public Class Admin_HelpList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds the filter condition that Page_Load builds and bindData later reuses.
    ''' </summary>
    Dim SqlStr As String = ""
    Dim CID As Integer
    Dim CPath As String = ""
    Dim CPID As Integer
    Dim CName As String = ""
    Dim CRootID As Integer

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim cKey As String
        Dim cHID As Integer

        CID = Strint(Request.QueryString("CID"))
        ' CPath, set here from CID, limits both the list filter and Del to entries whose
        ' H_CityPath starts with it.
        Call CheckCID(CID, CPath, CPID, CName, CRootID)

        Admin.CheckLogin(CID, CPath)
        If Admin.CheckPermissions("22|23") = False Then
            Response.Write("您无权管理帮助中心！") : Response.End()
        End If
        ' Del runs before the filters are built. Its success path ends the response, and its
        ' failure paths fall back to rendering the list.
        If LCase(Request.QueryString("act")) = "del" Then Call Del()

        cKey = ReplaceTitle(Request.QueryString("Key"))
        cHID = Strint(Request.QueryString("HID"))
        ' Every clause starts with " And ". With CID>0 and HID=3, SqlStr becomes " And H_CityPath
        ' Like '<path>%' And H_CategoryID=3".
        If CID > 0 Then SqlStr = " And H_CityPath Like '" & CPath & "%'"
        If cHID > 0 Then SqlStr &= " And H_CategoryID=" & cHID
        If cKey <> "" Then SqlStr &= " And (H_Title Like '%" & cKey.Replace("'", "''") & "%' Or H_Text Like '%" & cKey.Replace("'", "''") & "%')"

        ' Mid from character 5 drops " And", which gives "Where  H_CityPath ..." for the count
        ' query.
        If SqlStr <> "" Then SqlStr = "Where " & Mid(SqlStr, 5)
        YTPage.RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(H_ID) From " & ConfigurationManager.AppSettings("TablePrefix") & "Help " & SqlStr))
        ' Mid from character 6 removes the five letters of "Where", leaving only the condition
        ' that bindData passes as @Where.
        If SqlStr <> "" Then SqlStr = Mid(SqlStr, 6)

        ' The category drop-down is filled only on the first request, so postbacks keep the items
        ' and the selection already made.
        If Not IsPostBack Then
            Dim tmpNodes As XmlNodeList = LoadCacheList("helpcategory").DocumentElement.SelectNodes("helpcategory")
            H_CategoryID.Items.Add(New ListItem("选择分类", "0"))
            For Each xNode1 As XmlNode In tmpNodes
                H_CategoryID.Items.Add(New ListItem(xNode1.Attributes("t_name").Value, xNode1.Attributes("t_id").Value))
            Next
            tmpNodes = Nothing
            ' If HID is not 0 or an id in the cached list, FindByValue finds no item and nothing is selected.
            Dim selItem As ListItem = H_CategoryID.Items.FindByValue(cHID.ToString)
            If selItem IsNot Nothing Then selItem.Selected = True
        End If
        ' The current city id and keyword are written back into the form so that the next request
        ' keeps the same filters.
        CityID.Value = CID
        Key.Text = cKey
    End Sub

    Sub bindData(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' This depends on SqlStr and YTPage.RecordCount having been set in Page_Load.
        Dim listDr As SqlDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "H_ID,H_Title"), New SqlParameter("@tblName", ConfigurationManager.AppSettings("TablePrefix") & "Help"), New SqlParameter("@Where", SqlStr), New SqlParameter("@Orderby", " Order By H_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        Try
            Admin_HelpList_Repeater.DataSource = listDr
            Admin_HelpList_Repeater.DataBind()
        Finally
            ' The reader is closed in Finally, even if binding throws.
            listDr.Close()
        End Try
    End Sub

    Sub Del()
        ' Deleting also needs permission 23. Without it the message is written and the list still
        ' renders.
        If Admin.CheckPermissions("23") = False Then
            Response.Write("您无权删除帮助中心！") : Exit Sub
        End If
        Dim ids As String = ReplaceTitle(Request.QueryString("ID")).Replace(" ", ""), arrayid() As String = Split(ids, ",")
        For i As Integer = 0 To UBound(arrayid)
            ' A single invalid id makes Del exit silently, and no file or row is removed.
            If Strint(arrayid(i)) = 0 Then arrayid = Nothing : Exit Sub
            arrayid(i) = CStr(Strint(arrayid(i)))
        Next
        ids = Join(arrayid, ",")
        Dim dr As SqlDataReader
        dr = DbHelper.ExecuteReader(CommandType.Text, "Select H_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "Help] Where H_CityPath Like '" & CPath & "%' And H_ID in (" & ids & ")")
        Do While dr.Read
            ' Files linked through H_RanNum are removed while the rows still exist. The reader is
            ' closed before the delete.
            RanNumDelFile(dr("H_RanNum"))
        Loop
        dr.Close()
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Help] Where H_CityPath Like '" & CPath & "%' And H_ID in (" & ids & ")")
        Response.Write("<script>location='Admin_HelpList.aspx';</script>")
        Response.End()
    End Sub
End Class
