Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Configuration
Imports VelroLor.Comm

Partial Public Class Admin_ComComments
    Inherits System.Web.UI.Page

    Public ComID As Integer
    ''' <summary>
    ''' Labels of up to four rating items taken from ComInfo; Del counts the non-empty ones to
    ''' average a comment's ratings.
    ''' </summary>
    Public CProject_0 As String
    Public CProject_1 As String
    Public CProject_2 As String
    Public CProject_3 As String
    ''' <summary>
    ''' Restricts rows to this shop and is shared by the count in Page_Load and the paging query in
    ''' bindData.
    ''' </summary>
    Dim Where As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Errstr As String

        Admin.CheckLogin()
        If Not Admin.CheckPermissions("50|51") Then
            Response.Write("您无权管理商铺！")
            Response.End()
        End If

        ComID = YTGlobal.Strint(Request.QueryString("ComID"))
        ' ComInfo must load before ShowCommentsProject and ComInfoDt are read; a non-empty Errstr
        ' shows the error and ends the response.
        ComInfo.ComID = ComID
        ComInfo.GetComInfo()
        If ComInfo.Errstr <> "" Then
            Errstr = ComInfo.Errstr
            ComInfo.Clear()
            YTGlobal.ShowErr(Errstr)
            Response.End()
        End If



        CProject_0 = ComInfo.ShowCommentsProject(0)
        CProject_1 = ComInfo.ShowCommentsProject(1)
        CProject_2 = ComInfo.ShowCommentsProject(2)
        CProject_3 = ComInfo.ShowCommentsProject(3)
        Where = "C_ComID=" & ComID
        If Not IsPostBack Then
            Navigation.Text = ComInfo.ComInfoDt.Rows(0)("u_comname")
            ' Del ends the response itself, so the record count below runs only when nothing is
            ' deleted.
            If (Not Request.QueryString("act") Is Nothing) AndAlso Request.QueryString("act").ToLower = "del" Then
                Del()
            End If
            ' The total is stored in YTPage, and bindData passes it to the paging procedure as
            ' @Counts.
            YTPage.RecordCount = Convert.ToInt32(Data.DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From " + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "ComComments Where " & Where))
        End If

        ComInfo.Clear()
    End Sub
    Sub bindData(ByVal sender As Object, ByVal e As EventArgs)
        ' Fetches one page through the YT_Page stored procedure by joining comments to their
        ' authors in User; the reader is closed after DataBind has consumed it.
        Repeater.DataSource = Data.DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", New DbParameter() {New SqlParameter("@Fieldstr", "C_ID,C_Comments_0,C_Comments_1,C_Comments_2,C_Comments_3,C_Text,C_StartDate,U_UserName,U_ID"), New SqlParameter("@tblName", "[" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "ComComments],[" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "User]"), New SqlParameter("@Where", " U_ID=C_UserID And " & Where), New SqlParameter("@Orderby", " Order By C_ID Desc"), New SqlParameter("@pageSize", YTPage.PageSize), New SqlParameter("@page", YTPage.CurrentPageIndex), New SqlParameter("@Counts", YTPage.RecordCount)})
        Repeater.DataBind()
        CType(Repeater.DataSource, IDataReader).Close()
    End Sub
    Sub Del()
        Dim ID As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        Dim Reader As SqlDataReader
        If ID = "" Then
            Exit Sub
        End If
        Dim IDArr() As String = Split(ID, ",")
        Dim i As Integer
        ' Any entry that converts to 0, such as a non-numeric value or a blank left by a trailing
        ' comma, cancels the whole delete without a message.
        For i = 0 To UBound(IDArr)
            If YTGlobal.Strint(IDArr(i)) = 0 Then
                IDArr = Nothing
                Exit Sub
            End If
        Next
        IDArr = Nothing
        ' ThisCount counts the rows read, and Score(0..4) counts them by rating level 1 to 5.
        Dim ThisCount As Short
        Dim CProject_Count, Comm As Short
        If CProject_0 <> "" Then CProject_Count += 1
        If CProject_1 <> "" Then CProject_Count += 1
        If CProject_2 <> "" Then CProject_Count += 1
        If CProject_3 <> "" Then CProject_Count += 1
        Dim Score(4) As Integer
        For i = 0 To 4
            Score(i) = 0
        Next
        Reader = Data.DbHelper.ExecuteReader(CommandType.Text, "Select C_Comments_0,C_Comments_1,C_Comments_2,C_Comments_3 From [" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "ComComments] Where C_ID in (" & ID & ") And C_ComID=" & ComID)
        Try
        While Reader.Read()
            ' Sums all four rating columns, divides by the number of configured items, truncates
            ' with Int and clamps the result to 1..5; for example, ratings 4,5,3,0 over 3 items
            ' give 12/3=4, which adds to Score(3).
            If CProject_Count > 0 Then Comm = Int((Reader("C_Comments_0") + Reader("C_Comments_1") + Reader("C_Comments_2") + Reader("C_Comments_3")) / CProject_Count)
            If Comm < 1 Then
                Comm = 1
            ElseIf Comm > 5 Then
                Comm = 5
            End If
            Score(Comm - 1) += 1
            ThisCount += 1
        End While
        Finally
            Reader.Close()
        End Try
        ' Uses the same ID and shop filter as the read, so the tallies match the rows removed.
        Data.DbHelper.ExecuteNonQuery("Delete From [" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "ComComments] Where C_ID in (" & ID & ") And C_ComID=" & ComID)
        ' Subtracts the deleted comments' level counts and their total from the shop's aggregate
        ' counters.
        Data.DbHelper.ExecuteNonQuery("UpDate [" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "User] Set U_ComScore_1=U_ComScore_1-" & Score(0) & ",U_ComScore_2=U_ComScore_2-" & Score(1) & ",U_ComScore_3=U_ComScore_3-" & Score(2) & ",U_ComScore_4=U_ComScore_4-" & Score(3) & ",U_ComScore_5=U_ComScore_5-" & Score(4) & ",U_ComScoreCount=U_ComScoreCount-" & ThisCount & " Where U_ID=" & ComID)
        ' Recomputes the share of ratings at levels 3 to 5 as a percentage, giving 0 when no
        ' ratings remain; for example, 6 of 8 gives 75.
        Data.DbHelper.ExecuteNonQuery("UpDate [" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "User] Set U_ComHaoScoreRate=Case When U_ComScoreCount>0 Then (U_ComScore_3+U_ComScore_4+U_ComScore_5)*100/U_ComScoreCount Else 0 End Where U_ID=" & ComID)
        Response.Write("<script>alert('删除成功！');location='Admin_ComComments.aspx?ComID=" & ComID & "';</script>")
        Score = Nothing
        Response.End()
    End Sub
End Class
