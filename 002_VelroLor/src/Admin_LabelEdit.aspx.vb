Imports System.Configuration, VelroLor.Comm, VelroLor.Data, System.Web.UI.WebControls, System.Data, System.Xml, System.IO

Partial Public Class Admin_LabelEdit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' ThisID comes from the query string on every request, postbacks included, so Button1_Click
    ''' can use it to find the row again. LType is set only on the first load and is not kept
    ''' between requests.
    ''' </summary>
    Dim ThisID, LType As Integer
    ''' <summary>
    ''' TempArray holds the ∮-separated parts of a multi-value label only while Page_Load fills the
    ''' eight text boxes.
    ''' </summary>
    Dim TempArray() As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Admin.CheckLogin()
        If Not Admin.CheckPermissions("") Then
            Response.Write("您无权管理标签！")
            Response.End()
        End If

        ' ThisID is read before the IsPostBack check, so the first load and the save handler both
        ' work on the same label ID.
        ThisID = YTGlobal.Strint(Request.QueryString("ID"))
        If Not IsPostBack Then
            Dim ThisDT As DataTable
            ThisDT = DbHelper.ExecuteDataset("Select L_Name,L_Text,L_Remark,L_CategoryID,L_CategoryPath,L_Type From [" & ConfigurationManager.AppSettings.Item("TablePrefix") & "Label] Where L_ID=" & ThisID).Tables(0)
            ' If no row matches, Response.End stops the request before Rows(0) is read.
            If ThisDT.Rows.Count = 0 Then
                ThisDT.Clear()
                Response.Write("参数错误！")
                Response.End()
            End If
            ' The stored name carries a three-character prefix, and Substring(3) removes it, so
            ' "my_footer" shows as "footer". Button1_Click adds "my_" back when saving.
            L_Name.Text = ThisDT.Rows(0).Item("L_Name").ToString.Substring(3)
            L_Remark.Text = ThisDT.Rows(0).Item("L_Remark")

            LID.Value = ThisDT.Rows(0).Item("L_CategoryID")
            LType = YTGlobal.Strint(ThisDT.Rows(0).Item("L_Type"))

            ' Type 1 labels keep eight values joined by ∮ in L_Text. The single-text row is hidden
            ' and the eight boxes are filled, which needs at least seven separators so that
            ' indexes 0 to 7 exist.
            If LType = 1 Then   '~多选
                L_Text.Parent.Parent.Visible = False
                TempArray = Split(ThisDT.Rows(0).Item("L_Text"), "∮")
                L_Text_0.Text = TempArray(0) : L_Text_1.Text = TempArray(1) : L_Text_2.Text = TempArray(2) : L_Text_3.Text = TempArray(3)
                L_Text_4.Text = TempArray(4) : L_Text_5.Text = TempArray(5) : L_Text_6.Text = TempArray(6) : L_Text_7.Text = TempArray(7)
                TempArray = Nothing
            Else
                ' Every other type uses the single box. The control two levels above each of the
                ' eight multi-value boxes is hidden.
                L_Text.Text = ThisDT.Rows(0).Item("L_Text")
                L_Text_0.Parent.Parent.Visible = False
                L_Text_1.Parent.Parent.Visible = False
                L_Text_2.Parent.Parent.Visible = False
                L_Text_3.Parent.Parent.Visible = False
                L_Text_4.Parent.Parent.Visible = False
                L_Text_5.Parent.Parent.Visible = False
                L_Text_6.Parent.Parent.Visible = False
                L_Text_7.Parent.Parent.Visible = False
            End If
            ThisDT.Clear()
        End If
    End Sub

    '修改
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Dim Text, ThisL_Name, L_Remark, OldL_Name, CategoryPath As String
        Dim CategoryID, L_Type As Integer
        ' The name is rebuilt with the "my_" prefix and lower-cased, so an entry of "Footer"
        ' becomes "my_footer".
        Text = "" : L_Remark = YTGlobal.ReplaceTitle(Me.L_Remark.Text) : ThisL_Name = "my_" & YTGlobal.ReplaceTitle(L_Name.Text).ToLower
        ' ",0," is the path kept when the category ID is zero or less.
        CategoryID = YTGlobal.Strint(LID.Value) : CategoryPath = ",0,"

        If CategoryID > 0 Then
            Dim BookNode As XmlNode
            ' The category path is taken from the cached LabelCategory XML list, not from the
            ' database.
            BookNode = YTGlobal.LoadCacheList("LabelCategory").DocumentElement.SelectSingleNode("labelcategory[@t_id='" & CategoryID & "']")
            If BookNode Is Nothing Then
                Response.Write("<script>alert('参数错误！');history.go(-1);</script>")
                Response.End()
            Else
                CategoryPath = BookNode.Attributes("t_path").Value
            End If
            BookNode = Nothing
        End If

        ' An empty name box leaves just "my_", which is rejected.
        If ThisL_Name = "my_" Then
            Response.Write("<script>alert('标签名不能为空！');history.go(-1);</script>")
            Response.End()
        End If

        ' The name becomes a .tpl file name, so any character not allowed in file names is
        ' refused.
        If ThisL_Name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Response.Write("<script>alert('参数错误！');history.go(-1);</script>")
            Response.End()
        End If

        Dim ThisNode As XmlNode
        ' The old name and the type come from the cached label list, because LType from Page_Load
        ' is not available on a postback.
        ThisNode = YTGlobal.LoadCacheList("label").DocumentElement.SelectSingleNode("label[@l_id='" & ThisID & "']")
        If ThisNode Is Nothing Then
            Response.Write("<script>alert('参数错误！');history.go(-1);</script>")
            Response.End()
        Else
            OldL_Name = ThisNode.Attributes("l_name").Value
            L_Type = YTGlobal.Strint(ThisNode.Attributes("l_type").Value)
        End If
        ThisNode = Nothing

        ' The duplicate check runs only on a rename; otherwise the label would find itself.
        If ThisL_Name <> OldL_Name Then     '~判断是否重名
            Dim LabelNode As XmlNode
            LabelNode = YTGlobal.LoadCacheList("label").DocumentElement.SelectSingleNode("label[@l_name='" & ThisL_Name & "']")
            If Not LabelNode Is Nothing Then
                Response.Write("<script>alert('标签名重复！');history.go(-1);</script>")
                Response.End()
            End If
        End If

        ' Type 0 reads the single box. Any other type joins the eight boxes with ∮, matching the
        ' split in Page_Load.
        If L_Type = 0 Then
            Text = YTGlobal.AdminReplace(L_Text.Text)
        Else
            Text = YTGlobal.AdminReplace(L_Text_0.Text) & "∮" & YTGlobal.AdminReplace(L_Text_1.Text) & "∮" & YTGlobal.AdminReplace(L_Text_2.Text) & "∮" & YTGlobal.AdminReplace(L_Text_3.Text) & "∮" & YTGlobal.AdminReplace(L_Text_4.Text) & "∮" & YTGlobal.AdminReplace(L_Text_5.Text) & "∮" & YTGlobal.AdminReplace(L_Text_6.Text) & "∮" & YTGlobal.AdminReplace(L_Text_7.Text)
        End If

        DbHelper.ExecuteNonQuery("UpDate  [" & ConfigurationManager.AppSettings("TablePrefix") & "Label] Set L_Text='" & Text & "',L_Name='" & ThisL_Name & "',L_Remark='" & L_Remark & "',L_CategoryPath='" & CategoryPath & "',L_CategoryID=" & CategoryID & " Where L_ID=" & ThisID)
        ' The template is written under the new name, with doubled single quotes in Text turned
        ' back into single ones for the file.
        YTGlobal.WriteFile("Resource/Label/" & ThisL_Name & ".tpl", Text.Replace("''", "'"))

        ' On a rename, the old .tpl file is deleted so that only the file under the new name
        ' remains. A missing old file is skipped.
        If ThisL_Name <> OldL_Name Then     '~重命名的情况下
            Dim FilePath As String = Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/Label/" & OldL_Name & ".tpl")
            If File.Exists(FilePath) Then
                File.Delete(FilePath)
            End If
        End If

        ' The cached label list is rebuilt from the table, so later name and ID lookups see this
        ' edit.
        YTGlobal.DataToXml("Select L_ID,L_Name,L_Type,L_CategoryID,L_CategoryPath,L_Remark From [" & ConfigurationManager.AppSettings("TablePrefix") & "Label]", "Label", "LabelList")

        ' The browser goes back to the same label ID, so Page_Load shows the saved values.
        Response.Write("<script>location='?id=" & ThisID & "';</script>")
        Response.End()
    End Sub

End Class
