Imports System.Configuration
Imports System.Data.SqlClient
Imports VelroLor.Data

Public Class Info
    '信息数目:地区、分类按路径,UserID>0时只计该会员,Top>0只计置顶,Bidding>0只计竞价;Mark为-1时计已发布且未过期的,否则计I_Mark=Mark的
    Public Shared Function Count(ByVal CityID As Integer, ByVal CategoryID As Integer, ByVal UserID As Integer, ByVal Top As Integer, ByVal Mark As Integer, ByVal Bidding As Integer) As Integer
        Dim CPath As String = "", TPath As String = "", N As Integer, S As String = ""
        Dim Sql As String = "Select Count(I_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_Mark=1 And Datediff(day,I_StopDate,GetDate())<=0"
        Dim Params As New List(Of SqlParameter)
        ' CityID and CategoryID are passed ByRef. An ID not found in its cached list is reset to
        ' 0, which skips its path filter below. N and S only receive values that are thrown away.
        YTGlobal.CheckCID(CityID, CPath, N, S, N)
        YTGlobal.CheckTID(CategoryID, TPath, N, S, N)
        ' Any Mark other than -1 replaces the whole query, so the published-and-not-expired
        ' condition is dropped.
        If Mark <> -1 Then
            Sql = "Select Count(I_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_Mark=@Mark"
            Params.Add(New SqlParameter("@Mark", CObj(Mark)))
        End If
        If CityID > 0 Then
            Sql &= " And I_CityPath Like @CityPath"
            ' Paths have the form ",0,3,17,". The prefix ",0,3,%" matches that region and every
            ' region below it, because the trailing comma stops ",0,31," from matching.
            Params.Add(New SqlParameter("@CityPath", CPath & "%"))
        End If
        If CategoryID > 0 Then
            Sql &= " And I_CategoryPath Like @CategoryPath"
            Params.Add(New SqlParameter("@CategoryPath", TPath & "%"))
        End If
        If UserID > 0 Then
            Sql &= " And I_UserID=@UserID"
            Params.Add(New SqlParameter("@UserID", CObj(UserID)))
        End If
        ' Top and Bidding only narrow the count and add fixed conditions, so they need no
        ' parameters.
        If Top > 0 Then Sql &= " And I_Top>0"
        If Bidding > 0 Then Sql &= " And I_Bidding>0"
        Return Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, Sql, Params.ToArray))
    End Function
End Class
