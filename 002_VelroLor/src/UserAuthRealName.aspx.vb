' Lets a logged-in user submit a real name and an identity picture for review, and loads the
' stored values into public fields. With act=save, Page_Load validates the input. If the picture
' or name differs from the stored row, it marks the new upload in use, releases the old one, and
' writes the name, picture and a review state; otherwise it reports nothing changed. Without act
' it only copies the user's row into the fields.
Imports System
Imports System.Data
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports VelroLor.Data
Imports VelroLor.Comm


Public Class _UserCenter_UserAuthRealName
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These four fields are filled at the end of Page_Load for rendering the page.
    ''' </summary>
    Public AuthRealName As Integer
    Public Rannum As String
    Public IdPic As String
    Public realname As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Act As String = LCase(ReplaceTitle(Request.QueryString("act")))
        Dim field As String
        Dim dt As DataTable
        CheckLogin("<script>location='" & System.Configuration.ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/UserAuthRealName.aspx") & "'</script>")
        Dim UserID As Integer = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        Dim UserSet As Array = GetCache("userset")
        ' Entry 17 of the cached user settings equal to "0" turns real-name verification off.
        If UserSet(17) = "0" Then
            ShowErr("实名认证未开启！")
            Response.End()
        End If
        dt = DbHelper.ExecuteDataset("Select U_IDPic,U_AuthRealName,U_rannum,U_RealName From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & UserID).Tables(0)
        If Act = "save" Then
            ' ExtractionPic gets the user's U_rannum and the posted IDPic. An empty result means
            ' no usable picture.
            IdPic = ExtractionPic(dt.Rows(0)("U_rannum").ToString(), ReplaceTitle(Request.Form("IDPic")))
            realname = ReplaceTitle(Request.Form("RealName"))
            If IdPic = "" Then
                dt.Dispose()
                dt = Nothing
                ShowErr("请上传证件图片!")
                Response.End()
            End If
            ' The name must be 2 to 6 characters, each in the range U+4E00 to U+9FA5.
            If realname = "" OrElse Not ReTest(realname, "^[\u4e00-\u9fa5]{2,6}$") Then
                dt.Dispose()
                dt = Nothing
                ShowErr("请填写您的真实姓名!")
                Response.End()
            End If
            field = ""
            If IdPic <> dt.Rows(0)("U_IDPic").ToString() & "" OrElse dt.Rows(0)("U_RealName").ToString() <> realname Then
                If IdPic <> dt.Rows(0)("U_IDPic").ToString() & "" Then
                    If dt.Rows(0)("U_IDPic").ToString() <> "" Then
                        ' F_DY marks uploads by file name: the old picture is set to 0 and the new
                        ' one to 1.
                        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_FileName='" & Replace(dt.Rows(0)("U_IDPic").ToString(), "'", "''") & "'")
                    End If
                    DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=1 Where F_FileName='" & Replace(IdPic, "'", "''") & "'")
                    field = "U_IDPic='" & Replace(IdPic, "'", "''") & "',"
                End If
                ' A user at state 0 moves to 1, and any other state becomes 2.
                If dt.Rows(0)("U_AuthRealName") = 0 Then
                    field += "U_AuthRealName=1,"
                Else
                    field += "U_AuthRealName=2,"
                End If

                dt.Dispose()
                dt = Nothing

                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set " & field & "U_RealName='" & Replace(realname, "'", "''") & "' Where U_ID=" & UserID)
                Response.Write("<script>alert('提交成功请等待审核！');location='" & PageLink("UserAuthRealName.aspx") & "';</script>")
            Else
                Response.Write("<script>alert('您未修改,无需提交！');location='" & PageLink("UserAuthRealName.aspx") & "';</script>")
                dt.Dispose()
                dt = Nothing
            End If
            Response.End()
        End If
        IdPic = dt.Rows(0)("U_IDPic").ToString()
        AuthRealName = dt.Rows(0)("U_AuthRealName")
        Rannum = dt.Rows(0)("U_rannum")
        realname = dt.Rows(0)("U_RealName")
        dt.Dispose()
        dt = Nothing
    End Sub
End Class
