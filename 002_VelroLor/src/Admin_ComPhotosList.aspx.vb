' Lists one company's photos, with optional category and title filters, and deletes the photos it
' is asked to. Page_Load checks access and looks up the company name from ComID, ending the
' response when the name comes back empty. When act is del it runs Del, which ends the response
' itself. Otherwise it builds the shared Where clause and stores the matching count in the pager.
' bindData reuses that Where and count to fetch one page through the YT_Page stored procedure.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration

Public Class Admin_ComPhotosList
    Inherits System.Web.UI.Page
    Public ComID As Integer
    Private Where As String
    Public TID As Integer
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim JsArr, FClass As String, TNum, FDepth As Integer
        TID = Comm.YTGlobal.Strint(Request.QueryString("TID"))
        Comm.Admin.CheckLogin()
        If Not Comm.Admin.CheckPermissions("50|51") Then
            Response.Write("您无权管理商铺！")
            Response.End()
        End If
        ComID = Comm.YTGlobal.Strint(Request.QueryString("ComID"))
        Navigation.Text = Convert.ToString(Data.DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComName From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID))
        If Navigation.Text = "" Then
            Response.Write("参数错误！")
            Response.End()
        End If
        If Comm.YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower = "del" Then
            Me.Del()
        End If
        JsArr = "" : FClass = ""
        Comm.YTGlobal.CheckPID(ComID, TID, JsArr, FDepth, FClass, TNum, 3)
        CategoryID.Value = TID
        Key.Text = Comm.YTGlobal.ReplaceTitle(Request.QueryString("key"))
        ' Where starts as Nothing, so it begins with a space, and each later filter is joined with
        ' And. Example: ComID 5, TID 0 and key sea give " P_ComID=5 And P_Title Like '%sea%'".
        Where = Where & " P_ComID=" & ComID
        If TID > 0 Then
            ' The trailing wildcard matches the chosen category and every category whose stored
            ' path starts with the same text.
            Where = Where & " And P_ComCategoryPath Like '" & JsArr & "%'"
        End If
        If Key.Text <> "" Then
            Where = Where & " And P_Title Like '%" & Replace(Key.Text, "'", "''") & "%'"
        End If
        YTPage.RecordCount = Convert.ToInt32(Data.DbHelper.ExecuteScalar(CommandType.Text, "Select Count(P_ID) From " & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos Where " & Where))
    End Sub

    Public Sub bindData(ByVal sender As Object, ByVal e As EventArgs)
        ' The join condition is added only here, so the pager count, taken without the join, can
        ' differ from the rows returned when a photo has no owner row.
        Repeater.DataSource = Data.DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New SqlParameter("@Fieldstr", "P_ID,P_Title,P_Pic"), New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos],[" & ConfigurationManager.AppSettings("TablePrefix") & "User]"), New SqlParameter("@Where", "U_ID=P_ComID And " & Where), New SqlParameter("@Orderby", " Order By P_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount))
        Repeater.DataBind()
        ' The reader is closed only after DataBind has read it, since closing it earlier would
        ' leave the repeater nothing to read.
        CType(Repeater.DataSource, IDataReader).Close()
    End Sub

    Sub Del()
        Dim MyStr As String
        Dim MyArr As String(), R As Integer, DR As SqlDataReader
        ' Spaces are stripped so that "3, 7" splits into clean items.
        MyStr = Comm.YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        If MyStr = "" Then
            Exit Sub
        End If
        MyArr = Split(MyStr, ",")
        For R = 0 To UBound(MyArr)
            ' A single item that converts to zero aborts the whole delete without a message.
            ' Example: "3,x,7" deletes nothing.
            If Comm.YTGlobal.Strint(MyArr(R)) = 0 Then
                MyArr = Nothing
                Exit Sub
            End If
            ' Each item is replaced by its converted value before being joined into the In list.
            MyArr(R) = Comm.YTGlobal.Strint(MyArr(R)).ToString()
        Next
        MyStr = Join(MyArr, ",")
        MyArr = Nothing
        DR = Data.DbHelper.ExecuteReader(CommandType.Text, "Select P_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where P_ID in (" & MyStr & ")")
        ' Files are removed by random number first, because those numbers come from the rows that
        ' the next statement deletes.
        Do Until DR.Read = False
            Comm.YTGlobal.RanNumDelFile(DR("P_RanNum"))
        Loop
        DR.Close()
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where P_ID in (" & MyStr & ")")
        ' The redirect keeps ComID and TID, so the list reopens on the same company and category,
        ' but the key filter is dropped.
        Response.Write("<script>alert('删除成功！');location='Admin_ComPhotosList.aspx?ComID=" & ComID & "&TID=" & TID & "';</script>")
        Response.End()
    End Sub

End Class
