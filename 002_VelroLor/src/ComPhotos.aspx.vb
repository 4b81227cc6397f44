Imports System.Configuration
Imports VelroLor.Data
Imports VelroLor.Comm
Imports System.data
Imports System
Partial Class _UserCenter_ComPhotos
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' ThisID is the photo being edited, and 0 means a new photo. It is read on every request,
    ''' postbacks included, so Button1_Click sees it.
    ''' </summary>
    Public ThisID As Integer
    Public ComID As Integer
    Dim Dt As DataTable
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        checkLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/ComPhotos.aspx") & "'</script>")
        ComID = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))

        If DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If

        ThisID = Strint(Request.QueryString("ID"))
        ' The form is filled only on first load, so values posted back are not overwritten before
        ' Button1_Click.
        If Not IsPostBack Then
            If ThisID > 0 Then
                Dt = DbHelper.ExecuteDataset("Select P_Title,P_RanNum,P_ComCategoryID,P_Text,P_Pic From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where P_ID=" & ThisID & " And P_ComID=" & ComID).Tables(0)
               
                ' A missing or unowned P_ID falls back to add mode (ThisID 0), which then gets a
                ' fresh GetRanNum value.
                If Dt.Rows.Count > 0 Then
                    P_Title.Text = Dt.Rows(0).Item("P_Title")
                    P_RanNum.Value = Dt.Rows(0).Item("P_RanNum")
                    P_ComCategoryID.Value = Dt.Rows(0).Item("P_ComCategoryID")
                    P_Text.Text = Dt.Rows(0).Item("P_Text").ToString
                    P_Pic.Value = Dt.Rows(0).Item("P_Pic").ToString
                Else
                    ThisID = 0
                End If
                Dt.Dispose()
                Dt = Nothing
            End If

            If ThisID = 0 Then
                P_RanNum.Value = GetRanNum()
            End If
        End If
    End Sub

    ''' <summary>
    ''' When editing, the RanNum is re-read from the row owned by ComID rather than taken from the
    ''' hidden field. &amp; "" turns Nothing into "", so an unowned ID fails the next check.
    ''' </summary>
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim P_RanNum_Value As String
        If ThisID > 0 Then
            P_RanNum_Value = DbHelper.ExecuteScalar(CommandType.Text, "Select P_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where P_ID=" & ThisID & " And P_ComID=" & ComID) & ""
        Else
            P_RanNum_Value = P_RanNum.Value
        End If

        ' Checks run in a fixed order (RanNum, title, category, text, picture). ShowErr followed
        ' by Response.End stops at the first failure.
        If P_RanNum_Value = "" Then
            ShowErr("非法提交！")
            Response.End()
        End If

        Dim P_Title_Value As String = ReplaceTitle(P_Title.Text)
        If P_Title_Value = "" Then
            ShowErr("请填写新闻标题！")
            Response.End()
        End If

        Dim P_ComCategoryID_Value As Integer = Strint(P_ComCategoryID.Value)
        Dim thePath As String = ""
        Dim theName As String = ""
        Dim trootid As Integer
        Dim tpid As Integer
        ' checkPID receives the chosen category ID along with thePath, and thePath is what gets
        ' stored as P_ComCategoryPath. A category ID of 0 is then rejected.
        checkPID(ComID, P_ComCategoryID_Value, thePath, tpid, theName, trootid, 3)
        If P_ComCategoryID_Value = 0 Then
            ShowErr("请选择新闻分类！")
            Response.End()
        End If

        Dim P_Text_Value As String = ReplaceText(P_Text.Text)
        If P_Text_Value = "" Then
            ShowErr("请填写新闻内容！")
            Response.End()
        End If

        ' ExtractionPic is given the RanNum and the submitted picture value, and an empty result
        ' is rejected.
        Dim P_Pic_Value As String = ExtractionPic(P_RanNum_Value, ReplaceTitle(P_Pic.Value))
        If P_Pic_Value = "" Then
            ShowErr("请上传图片！")
            Response.End()
        End If


        If ThisID = 0 Then
            DbHelper.ExecuteNonQuery("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] (P_Title,P_RanNum,P_ComCategoryID,P_ComCategoryPath,P_Text,P_ComID,P_Pic) " _
                & "values ('" & P_Title_Value.Replace("'", "''") & "','" & P_RanNum_Value.Replace("'", "''") & "'," & P_ComCategoryID_Value & ",'" & thePath & "','" & P_Text_Value.Replace("'", "''") & "'," & ComID & ",'" & P_Pic_Value.Replace("'", "''") & "')")
            Response.Write("<script>alert('添加成功。');location='" & PageLink("ComPhotos.aspx") & "';</script>")
        Else
            ' Before the update, UpFile rows carrying this RanNum get F_DY=0. UpDateFile is then
            ' called with the new picture value.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum='" & P_RanNum_Value.Replace("'", "''") & "'")
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Set P_Title='" & P_Title_Value.Replace("'", "''") & "',P_ComCategoryID=" & P_ComCategoryID_Value & ",P_ComCategoryPath='" & thePath & "',P_Text='" & P_Text_Value.Replace("'", "''") & "',P_Pic='" & P_Pic_Value.Replace("'", "''") & "' Where P_ID=" & ThisID)
            Response.Write("<script>alert('修改成功。');location='" & PageLink("ComPhotosList.aspx") & "';</script>")
        End If

        ' UpDateFile runs for both insert and update, after the alert script is written.
        ' Response.End comes last.
        UpDateFile(P_Pic_Value, "")
        Response.End()
    End Sub
End Class
