Imports System.Data.SqlClient
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Comm.Admin
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data

Partial Public Class Admin_Help
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' An ID of 0 means add mode and a positive ID means edit mode, both here and in Submit_Click.
    ''' </summary>
    Public ThisID As Integer
    ''' <summary>
    ''' Despite its name, Dr holds a DataTable, not a reader.
    ''' </summary>
    Dim Dr As DataTable

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim AdminPermissions As Integer = 0 : Dim AdminPath As String = ",0,"
        Admin.CheckLogin(AdminPermissions, AdminPath)

        ThisID = Strint(Request.QueryString("ID"))

        If Not IsPostBack Then
            ' Add and edit need different permission codes; Submit_Click repeats the same check
            ' because this block is skipped on postback.
            If ThisID = 0 Then
                If CheckPermissions("21") = False Then
                    Response.Write("您无权添加帮助中心！")
                    Response.End()
                End If
            Else
                If CheckPermissions("22") = False Then
                    Response.Write("您无权编辑帮助中心！")
                    Response.End()
                End If
            End If

            ' The category list is built only on first load; the dropdown keeps its items across
            ' postbacks through view state. The "0" placeholder comes first.
            Dim XmlDoc = YTGlobal.LoadCacheList("helpcategory")
            Dim XmlNodeList = XmlDoc.DocumentElement.SelectNodes("helpcategory")
            Dim Xmlnode As Xml.XmlNode
            H_CategoryID.Items.Add(New System.Web.UI.WebControls.ListItem("选择分类", "0"))
            For Each Xmlnode In XmlNodeList
                H_CategoryID.Items.Add(New System.Web.UI.WebControls.ListItem(Xmlnode.Attributes("t_name").Value, Xmlnode.Attributes("t_id").Value))
            Next
            XmlDoc = Nothing : XmlNodeList = Nothing : Xmlnode = Nothing

            If ThisID > 0 Then
                ''编辑，读取帮助中心内容
                Dr = DbHelper.ExecuteDataset(CommandType.Text, "Select H_Title,H_CityID,H_CategoryID,H_Text,H_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "Help] Where H_CityPath Like '" & Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%' And H_ID=" & ThisID).Tables(0)
                If Dr.Rows.Count > 0 Then
                    ' FindByValue returns Nothing when the stored category is missing from the
                    ' cache, and then the placeholder stays selected.
                    Dim CatItem As System.Web.UI.WebControls.ListItem = H_CategoryID.Items.FindByValue(Dr.Rows(0)("H_CategoryID").ToString())
                    If CatItem IsNot Nothing Then CatItem.Selected = True
                    H_Title.Text = Dr.Rows(0)("H_Title").ToString()
                    H_Text.Text = Dr.Rows(0)("H_Text").ToString()
                    ' The hidden CityID and RanNum fields carry these values to Submit_Click.
                    CityID.Value = Dr.Rows(0)("H_CityID").ToString()
                    RanNum.Value = Dr.Rows(0)("H_RanNum").ToString()
                    Dr.Clear()
                Else
                    Dr.Clear()
                    Response.Write("参数错误")
                    Response.End()
                End If
                Navigation.Text = "编辑帮助"
            Else
                ''添加
                Navigation.Text = "添加帮助"
                ' A new entry takes the admin's city from Session and a fresh value from
                ' GetRanNum.
                CityID.Value = Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")
                RanNum.Value = YTGlobal.GetRanNum()
            End If
        End If
    End Sub

    Protected Sub Submit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit.Click

        Dim ThisParentID As Integer = 0
        Dim ThisLevel As Integer = 0
        ' The city comes from the hidden field. ThisCityPath as it stands after CheckCID is what
        ' goes into H_CityPath.
        Dim ThisCityID As Integer = Strint(CityID.Value)
        Dim ThisCityName As String
        Dim ThisCityPath As String = ""
        ThisCityName = ""

        YTGlobal.CheckCID(ThisCityID, ThisCityPath, ThisParentID, ThisCityName, ThisLevel)

        If ThisID = 0 Then
            If CheckPermissions("21") = False Then
                Response.Write("您无权添加帮助中心！")
                Response.End()
            End If
        Else
            If CheckPermissions("22") = False Then
                Response.Write("您无权编辑帮助中心！")
                Response.End()
            End If
        End If


        ' The category is read from the posted form value and checked against the cache below.
        Dim ThisCategoryID As Integer = Strint(Request.Form("H_CategoryID").ToString())
        Dim ThisRanNum As String = RanNum.Value
        Dim ThisTitle As String = YTGlobal.ReplaceTitle(H_Title.Text)
        ' The UBB text is converted to HTML, and single quotes are then doubled so the value fits
        ' in the quoted SQL literal.
        Dim ThisText As String = Ubb.ubb2html(H_Text.Text).ToString.Replace("'", "''")


        ' RanNum must be 14 to 18 characters, and its first four characters, then characters 5–6
        ' and 7–8, joined with hyphens, must pass IsDate; a 13-character value fails on length
        ' alone.
        If ThisRanNum.Length < 14 OrElse ThisRanNum.Length > 18 OrElse IsDate(Left(ThisRanNum, 4) & "-" & Mid(ThisRanNum, 5, 2) & "-" & Mid(ThisRanNum, 7, 2)) = False Then
            ' Exit Sub skips the save without ending the response, unlike the Response.End calls
            ' above.
            Response.Write("<script>alert('随机码错误!');history.go(-1);</script>") : Exit Sub
        End If

        ' The length check has already required at least 14 characters, so this condition is
        ' always true here.
        If ThisRanNum <> "" Then
            ' The category must exist in the cached list, so the "0" placeholder is rejected
            ' unless a node has t_id 0; an empty title or text is rejected too.
            If YTGlobal.LoadCacheList("HelpCategory").DocumentElement.SelectSingleNode("helpcategory[@t_id='" & ThisCategoryID & "']") Is Nothing OrElse ThisTitle = "" OrElse ThisText = "" Then
                Response.Write("<script>alert('非法提交');history.go(-1);</script>") : Exit Sub
            End If
        End If

        ' ExtractionPic gets the raw UBB text, not the converted HTML, together with RanNum, and
        ' this runs before the row is written.
        UpdateUp(ExtractionPic(ThisRanNum, H_Text.Text), ThisRanNum)

        If ThisID = 0 Then
            ' H_RanNum is set only on insert; the update leaves it as it was at creation.
            DbHelper.ExecuteNonQuery("Insert into [" & ConfigurationManager.AppSettings("TablePrefix") & "Help] (H_Title,H_CityID,H_CityPath,H_CategoryID,H_Text,H_RanNum) values ('" & ThisTitle & "'," & ThisCityID & ",'" & ThisCityPath & "'," & ThisCategoryID & ",'" & ThisText & "','" & ThisRanNum.Replace("'", "''") & "')")
            ' The referrer is JavaScript-encoded so it fits inside the quoted location string.
            Response.Write("<script>alert('恭喜您！添加成功!');location='" & HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>")
        Else
            ' The update uses the same city-path prefix condition as the load, so a row outside
            ' the admin's path is left unchanged.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Help] Set H_Title='" & ThisTitle & "',H_CityID=" & ThisCityID & ",H_CityPath='" & ThisCityPath & "',H_CategoryID=" & ThisCategoryID & ",H_Text='" & ThisText & "' Where H_CityPath Like '" & Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%' And H_ID=" & ThisID)
            Response.Write("<script>alert('恭喜您！修改成功!');location='" & HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>")
        End If

    End Sub

End Class
