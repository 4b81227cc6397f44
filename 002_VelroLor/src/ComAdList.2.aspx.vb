Imports System.Data.SqlClient
Imports System.Data

Imports System.Web.UI.WebControls
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data

Partial Class _UserCenter_ComAdList
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Lists the logged-in user's ads, newest ID first, and deletes the ads named in the query
    ''' string when act=del. DelUrl and EditUrl are format strings with a {0} placeholder for the
    ''' row ID. Del rebuilds the ID list as plain integers, then releases each ad's files and
    ''' deletes the rows, filtering both queries on A_ComID.
    ''' </summary>
    Public ComID As Integer
    Public DelUrl, EditUrl As String
    '代码编写
    Sub Page_Load(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/ComAdList.aspx") + "'</script>")
        ComID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        If DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & YTGlobal.PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If
        If YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower = "del" Then
            Call Del()
        End If
        DelUrl = YTGlobal.PageLink("ComAdList.aspx?id={0}&act=del")
        EditUrl = YTGlobal.PageLink("ComAd.aspx?id={0}")
        ComAd_Repeater.DataSource = DbHelper.ExecuteDataset("Select A_ID,A_Title,A_OrderID From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComAd] Where A_ComID=" & ComID & " Order By A_ID Desc").Tables(0)
        ComAd_Repeater.DataBind()
    End Sub

    ''' <summary>
    ''' If any ID is zero or not numeric, the method exits with nothing deleted. For example, "4,x"
    ''' deletes nothing and the list renders as usual.
    ''' </summary>
    Sub Del()
        Dim sTemp As String = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        If sTemp = "" Then Exit Sub
        Dim ArrID() As String = Split(sTemp, ",")
        For I As Integer = 0 To UBound(ArrID)
            If YTGlobal.Strint(ArrID(I)) = 0 Then
                ArrID = Nothing
                Exit Sub
            End If
            ' Each entry is rewritten in its integer form, so " 007" becomes "7" and the joined
            ' list holds only numbers.
            ArrID(I) = YTGlobal.Strint(ArrID(I)).ToString
        Next
        sTemp = Join(ArrID, ",")
        ArrID = Nothing
        Dim RS As SqlDataReader
        RS = DbHelper.ExecuteReader(CommandType.Text, "Select A_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComAd] Where A_ID in (" & sTemp & ") And A_ComID=" & ComID)
        ' Each ad's files are released through its random number. The reader is closed before the
        ' delete runs.
        While RS.Read
            '收回附件
            YTGlobal.RanNumDelFile(RS("A_RanNum"))
        End While
        RS.Close()
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComAd] Where A_ID in (" & sTemp & ") And A_ComID=" & ComID)
        Response.Write("<script>alert('删除成功！');location='ComAdList.aspx';</script>")
        Response.End()
    End Sub

End Class
