Imports System.IO
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data
Partial Public Class Admin_AddComTemplate
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Record ID from the query string, where zero or less means a new template. It is a plain
    ''' field, so it is read again on every request, postbacks included; Button1_Click relies on it
    ''' to choose between update and insert.
    ''' </summary>
    Dim ThisID As Int32
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim AdminDt As DataTable
        Dim AdminID As Int32
        Dim Permissions As String
        AdminID = 0
        Permissions = ",0,"
        Admin.CheckLogin(AdminID, Permissions)
        ' Response.End stops the request here, so no later code runs for a caller who fails the
        ' permission check.
        If Not Admin.CheckPermissions("") Then
            Response.Write("您无权管理模板！")
            Response.End()
        End If

        ThisID = YTGlobal.Strint(Request.QueryString("ID"))
        ' The controls are filled only on the first request, so a postback keeps what the user
        ' typed instead of reloading the stored values.
        If Not IsPostBack Then
            If ThisID > 0 Then
                AdminDt = DbHelper.ExecuteDataset("Select C_Name,C_Folder,C_Money,C_Text,C_RanNum,C_PreviewPic,C_Url From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComTemplate] Where C_ID=" & ThisID).Tables(0)
                If AdminDt.Rows.Count > 0 Then
                    C_Name.Text = AdminDt.Rows(0)("C_Name").ToString
                    C_Folder.Text = AdminDt.Rows(0)("C_Folder").ToString
                    C_Money.Text = AdminDt.Rows(0)("C_Money").ToString
                    C_Text.Text = AdminDt.Rows(0)("C_Text").ToString
                    ' The stored random code is kept in a hidden field. On save it must equal the
                    ' row's C_RanNum again, or the update is refused.
                    RanNum.Value = AdminDt.Rows(0)("C_RanNum").ToString
                    C_PreviewPic.Value = AdminDt.Rows(0)("C_PreviewPic").ToString
                    C_Url.Text = AdminDt.Rows(0)("C_Url").ToString
                    AdminDt.Clear()
                Else
                    ' An ID with no matching row writes a message and ends the response, so the
                    ' form is never shown for it.
                    AdminDt.Clear()
                    Response.Write("参数错误！")
                    Response.End()
                End If
                Navigation.Text = "修改商铺模板"
            Else
                ' A new template gets a fresh code here. Button1_Click later requires it to be 14
                ' to 18 characters long and to begin with a valid date.
                RanNum.Value = YTGlobal.GetRanNum()
                Navigation.Text = "添加商铺模板"
            End If
        End If
    End Sub
    Protected Sub Button1_Click(sender As Object, e As System.EventArgs) Handles Button1.Click
        Dim AdminDt As DataTable
        Dim C_fileName As String
        Dim C_MoneyN As Int32
        Dim C_RandNum As String
        Dim C_PreviewPicN As String
        Dim C_UrlN As String

        Dim C_NameN As String = YTGlobal.ReplaceTitle(C_Name.Text)
        C_fileName = YTGlobal.ReplaceTitle(C_Folder.Text)
        C_MoneyN = YTGlobal.Strint(C_Money.Text)
        ' Single quotes are doubled after the UBB conversion because the text is concatenated
        ' straight into the SQL literals of both the UPDATE and the INSERT.
        Dim C_TextN As String = Ubb.ubb2html(C_Text.Text).ToString.Replace("'", "''")
        C_RandNum = RanNum.Value

        C_PreviewPicN = YTGlobal.ExtractionPic(C_RandNum, YTGlobal.ReplaceTitle(C_PreviewPic.Value))
        C_UrlN = YTGlobal.ReplaceTitle(C_Url.Text)
        ' Response.End aborts the click before any directory or database change is made.
        If C_NameN = "" OrElse C_fileName = "" Then
            Response.Write("<script>alert('模板名或目录名为空!');history.go(-1);</script>")
            Response.End()
        End If

        If ThisID > 0 Then
            AdminDt = DbHelper.ExecuteDataset("Select C_Folder,C_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComTemplate] Where C_ID=" & ThisID).Tables(0)
            If AdminDt.Rows.Count = 0 Then
                AdminDt.Clear()
                Response.Write("参数错误！")
                Response.End()
            End If
            ' The form's hidden code is compared with the stored one before any file, folder or
            ' row is changed.
            If C_RandNum <> AdminDt.Rows(0)("C_RanNum").ToString Then
                AdminDt.Clear()
                Response.Write("<script>alert('随机码错误!');history.go(-1);</script>")
                Response.End()
            End If
            YTGlobal.UpdateUp(C_TextN & "," & C_PreviewPicN, C_RandNum)
            ' The folder is renamed only when the name changed. Directory.Move runs before the
            ' UPDATE, so if the move throws, the row keeps its old folder name.
            If C_fileName <> AdminDt.Rows(0)("C_Folder").ToString Then
                Directory.Move(Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/ComTemplate/" & AdminDt.Rows(0)("C_Folder").ToString), Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/ComTemplate/" & C_fileName))
            End If
            AdminDt.Clear()
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComTemplate] Set C_Name='" & C_NameN & "',C_Folder='" & C_fileName & "',C_Money=" & C_MoneyN & ",C_Text='" & C_TextN & "',C_PreviewPic='" & C_PreviewPicN & "',C_Url='" & C_UrlN & "' Where C_ID=" & ThisID)
        Else
            If C_RandNum.ToString.Length < 14 OrElse C_RandNum.ToString.Length > 18 Then
                Response.Write("<script>alert('随机码错误!');history.go(-1);</script>")
                Response.End()
            Else
                ' Characters 1–4, 5–6 and 7–8 are joined with dashes into a yyyy-MM-dd string and
                ' checked with IsDate, so the code must start with a real calendar date.
                If Not IsDate(Left(C_RandNum, 4) & "-" & Mid(C_RandNum, 5, 2) & "-" & Mid(C_RandNum, 7, 2)) Then
                    Response.Write("<script>alert('随机码错误!');history.go(-1);</script>")
                    Response.End()
                End If
            End If
            YTGlobal.UpdateUp(C_TextN & "," & C_PreviewPicN, C_RandNum)
            ' Directory.CreateDirectory does not fail if the folder already exists.
            Directory.CreateDirectory(Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/ComTemplate/" & C_fileName))
            DbHelper.ExecuteNonQuery("Insert into [" & ConfigurationManager.AppSettings("TablePrefix") & "ComTemplate] (C_Name,C_Folder,C_Money,C_Text,C_RanNum,C_PreviewPic,C_Url) values ('" & C_NameN & "','" & C_fileName & "'," & C_MoneyN & ",'" & C_TextN & "','" & C_RandNum.Replace("'", "''") & "','" & C_PreviewPicN & "','" & C_UrlN & "')")

        End If
        ' The XML list is rebuilt from the whole table after either branch, so it reflects the
        ' insert or update that was just made.
        YTGlobal.DataToXml("Select C_ID,C_Name,C_Folder,C_Money,C_PreviewPic,c_default From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComTemplate]", "ComTemplate", "ComTemplateList")
        Response.Redirect("Admin_ComTemplate.aspx")
    End Sub
End Class
