Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Configuration


Partial Class Admin_News
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' ThisID holds the record ID from the query string. A positive value means edit mode, and
    ''' Button1_Click uses it to choose between an update and an insert.
    ''' </summary>
    Dim ThisID As Integer
    ''' <summary>
    ''' SqlStr is shared text. Page_Load builds the full select in it, and Button1_Click reuses it
    ''' only for the optional city-path filter appended to the update.
    ''' </summary>
    Dim SqlStr As String

    ''' <summary>
    ''' Page_Load checks the login first. It then checks permission "2" when editing or "1" when
    ''' adding. On the first request it fills the form from the stored row, or seeds defaults for a
    ''' new item.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Admin_UserID As Integer = 0
        Dim Admin_CityPath As String = ",0,"
        ' Admin_UserID and Admin_CityPath are passed in with starting values and are not read
        ' again in this method.
        VelroLor.Comm.Admin.CheckLogin(Admin_UserID, Admin_CityPath)

        ThisID = YTGlobal.Strint(Request.QueryString("ID"))
        If ThisID > 0 Then
            If VelroLor.Comm.Admin.CheckPermissions("2") = False Then
                Response.Write("您无权编辑新闻！")
                Response.End()
            End If
        Else
            If VelroLor.Comm.Admin.CheckPermissions("1") = False Then
                Response.Write("您无权添加新闻！")
                Response.End()
            End If
        End If
        ' The form is filled only on the first request, so values posted back by the save click
        ' are not overwritten before Button1_Click reads them.
        If Page.IsPostBack = False Then
            If ThisID > 0 Then
                Navigation.Text = "编辑新闻"
                ' Only rows with N_Mark=0 are loaded, and the update uses the same condition, so a
                ' row with another mark can be neither opened nor saved here.
                SqlStr = "Select N_Title,N_CityID,N_CategoryID,N_Url,N_PreviewPic,N_Text,N_Source,N_Author,N_Popularity,N_Tj,N_Hdp,N_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "News] Where N_Mark=0 And N_ID=" & ThisID
                ' When the session city ID is above zero, the admin is limited to rows whose
                ' N_CityPath starts with the session city path. For example, ",0,5," matches
                ' ",0,5,12," through the Like prefix.
                If YTGlobal.Strint(System.Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")) > 0 Then
                    SqlStr = SqlStr & " And N_CityPath Like '" & System.Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%'"
                End If
                Dim dt As DataTable = DbHelper.ExecuteDataset(SqlStr).Tables(0)
                ' An empty result means the ID is unknown, marked, or outside the admin's city.
                ' Response.End stops the page before Rows(0) is read.
                If dt.Rows.Count = 0 Then
                    dt.Clear()
                    Response.Write("<script>alert('参数错误！');history.go(-1);</script>")
                    Response.End()
                End If
                N_Title.Text = dt.Rows(0)("N_Title")
                CityID.Value = dt.Rows(0)("N_CityID")
                NCategoryID.Value = dt.Rows(0)("N_CategoryID")
                N_Url.Text = dt.Rows(0)("N_Url")
                N_PreviewPic.Value = dt.Rows(0)("N_PreviewPic")
                N_Text.Text = dt.Rows(0)("N_Text")
                N_Source.Text = dt.Rows(0)("N_Source")
                N_Author.Text = dt.Rows(0)("N_Author")
                N_Popularity.Text = dt.Rows(0)("N_Popularity")
                ' N_Tj and N_Hdp are stored as 1/0 flags, and any value other than 1 leaves the
                ' box unchecked.
                If dt.Rows(0)("N_Tj") = 1 Then
                    N_Tj.Checked = True
                End If
                If dt.Rows(0)("N_Hdp") = 1 Then
                    N_Hdp.Checked = True
                End If
                ' The stored code goes into a hidden field so the save click can validate it and
                ' use it when matching uploaded pictures.
                RanNum.Value = dt.Rows(0)("N_RanNum")
                dt.Clear()
            Else
                ' A new item gets a fresh random code, the admin's session city, and zero for
                ' category and popularity.
                RanNum.Value = YTGlobal.GetRanNum()
                CityID.Value = Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")
                NCategoryID.Value = 0
                N_Popularity.Text = 0
                Navigation.Text = "添加新闻"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Button1_Click validates the city, the random code and the content, then works out the
    ''' picture list. It inserts or updates the row, writes an alert script and ends the response.
    ''' </summary>
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim v_Return As Integer
        Dim v_CityPics As Integer
        Dim v_NReturn As Integer
        Dim v_NPics As Integer
        Dim v_NCityID As Integer
        Dim v_CityRanNum As String = ""
        Dim v_CategoryPath As String = ""

        v_NCityID = YTGlobal.Strint(CityID.Value)
        ' v_CategoryPath, as left by CheckCID, must contain the session city path, otherwise the
        ' submission is rejected.
        YTGlobal.CheckCID(v_NCityID, v_CategoryPath, v_Return, v_CityRanNum, v_CityPics)
        If InStr(v_CategoryPath, System.Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath")) = 0 Then
            Response.Write("<script>alert('非法提交');history.go(-1);</script>")
            Response.End()
        End If

        Dim v_NCategoryID As Integer
        Dim v_Pics As Integer
        Dim v_NCategoryPath As String
        Dim v_NRanNum As String

        Dim v_NTitle As String
        Dim v_NUrl As String
        Dim v_NPreviewPic As String
        Dim v_NText As String
        Dim v_NSource As String
        Dim v_NAuthor As String
        Dim v_NPopularity As String
        Dim v_NTj As Integer
        Dim v_NHdp As Integer
        Dim v_RanNum As String
        Dim v_Pic As String

        Dim v_NAddTime As String
        v_RanNum = RanNum.Value
        ' The code must be 14 to 18 characters long. Its first eight characters are rebuilt as
        ' year-month-day text, so a month part of 13 fails IsDate and the submission is rejected.
        If v_RanNum.ToString.Length < 14 OrElse v_RanNum.ToString.Length > 18 Then
            Response.Write("<script>alert('随机码错误!');history.go(-1);</script>")
            Response.End()
        Else
            Dim MyDate(4) As String
            MyDate(0) = Left(v_RanNum, 4)
            MyDate(1) = "-"
            MyDate(2) = [Mid](v_RanNum, 5, 2)
            MyDate(3) = "-"
            MyDate(4) = [Mid](v_RanNum, 7, 2)
            If Not IsDate(String.Concat(MyDate)) Then
                Response.Write("<script>alert('随机码错误!');history.go(-1);</script>")
                Response.End()
            End If
        End If
        v_NRanNum = ""
        v_NCategoryPath = ""
        v_NCategoryID = YTGlobal.Strint(NCategoryID.Value)
        ' v_NCategoryPath starts empty and is stored as whatever CheckNID leaves in it.
        YTGlobal.CheckNID(v_NCategoryID, v_NCategoryPath, v_NReturn, v_NRanNum, v_NPics)
        v_NTitle = YTGlobal.ReplaceTitle(N_Title.Text)
        v_NUrl = YTGlobal.ReplaceTitle(N_Url.Text)
        v_NPreviewPic = YTGlobal.ReplaceTitle(N_PreviewPic.Value)
        ' The body is converted from UBB markup to HTML and its single quotes are doubled for the
        ' SQL literal. The other text fields go through ReplaceTitle instead.
        v_NText = Ubb.ubb2html(N_Text.Text).ToString.Replace("'", "''")
        v_NSource = YTGlobal.ReplaceTitle(N_Source.Text)
        v_NAuthor = YTGlobal.ReplaceTitle(N_Author.Text)
        v_NPopularity = YTGlobal.Strint(N_Popularity.Text)
        If N_Tj.Checked = True Then
            v_NTj = 1
        Else
            v_NTj = 0
        End If
        If N_Hdp.Checked = True Then
            v_NHdp = 1
        Else
            v_NHdp = 0
        End If
        ' With no city chosen, the city path stored on the row becomes ",0,".
        If v_NCityID = 0 Then
            v_CategoryPath = ",0,"
        End If
        ' Rejects a missing category or title, and requires exactly one of URL or body text. A URL
        ' must also pass ReTest's "url" check.
        If v_NCategoryID = 0 OrElse v_NTitle = "" OrElse (v_NUrl <> "" AndAlso v_NText <> "") OrElse (v_NUrl = "" AndAlso v_NText = "") OrElse (v_NUrl <> "" AndAlso YTGlobal.ReTest(v_NUrl, "url") = False) Then
            Response.Write("<script>alert('非法提交');history.go(-1);</script>")
            Response.End()
        End If
        ' The picture list is extracted from the body and preview picture for this random code,
        ' and UpdateUp is called with that list and the code.
        v_Pic = YTGlobal.ExtractionPic(v_RanNum, v_NText & v_NPreviewPic)
        YTGlobal.UpdateUp(v_Pic, v_RanNum)
        ' A preview picture found in the list is removed from it. For example, "a.jpg,b.jpg,c.jpg"
        ' with preview "b.jpg" is wrapped as ",a.jpg,b.jpg,c.jpg,", replaced to ",a.jpg,c.jpg,",
        ' then trimmed to "a.jpg,c.jpg". A preview not found in the list is cleared.
        If v_Pic <> "" Then
            If v_NPreviewPic <> "" Then
                If InStr(v_Pic, v_NPreviewPic) > 0 Then
                    v_Pic = Replace("," & v_Pic & ",", "," & v_NPreviewPic & ",", ",")
                    If Left(v_Pic, 1) = "," Then
                        v_Pic = [Mid](v_Pic, 2)
                    End If
                    If Right(v_Pic, 1) = "," Then
                        v_Pic = [Mid](v_Pic, 1, Len(v_Pic) - 1)
                    End If
                Else
                    v_NPreviewPic = ""
                End If
            End If
            ' v_Pics is the number of comma-separated entries left in the list.
            v_Pics = Split(v_Pic, ",").Length
        Else
            v_NPreviewPic = ""
            v_Pics = 0
        End If
        ' v_NAddTime carries the picture list, and that list is what gets written to N_Pic.
        v_NAddTime = v_Pic
        ' When ThisID is zero a new row is inserted with N_RanNum. The update branch leaves
        ' N_RanNum as stored.
        If ThisID = 0 Then

            DbHelper.ExecuteNonQuery("Insert into [" & ConfigurationManager.AppSettings("TablePrefix") & "News] (N_Title,N_CityID,N_CityPath,N_CategoryID,N_CategoryPath,N_Url,N_PreviewPic,N_Text,N_Source,N_Author,N_Popularity,N_Tj,N_Hdp,N_RanNum,N_Pic,N_Pics) values ('" & v_NTitle & "'," & v_NCityID & ",'" & v_CategoryPath & "'," & v_NCategoryID & ",'" & v_NCategoryPath & "','" & v_NUrl & "','" & v_NPreviewPic & "','" & v_NText & "','" & v_NSource & "','" & v_NAuthor & "'," & v_NPopularity & "," & v_NTj & "," & v_NHdp & ",'" & v_RanNum.Replace("'", "''") & "','" & v_NAddTime & "'," & v_Pics & ")")
            Response.Write("<script>alert('添加成功！');location='Admin_News.aspx';</script>")
        Else
            SqlStr = ""
            ' This repeats the city-path restriction of the load query, so an update outside the
            ' admin's city matches no row.
            If YTGlobal.Strint(System.Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")) > 0 Then
                SqlStr = " And N_CityPath Like '" & System.Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") & "%'"
            End If
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "News] Set N_Title='" & v_NTitle & "',N_CityID=" & v_NCityID & ",N_CityPath='" & v_CategoryPath & "',N_CategoryID=" & v_NCategoryID & ",N_CategoryPath='" & v_NCategoryPath & "',N_Url='" & v_NUrl & "',N_PreviewPic='" & v_NPreviewPic & "',N_Text='" & v_NText & "',N_Source='" & v_NSource & "',N_Author='" & v_NAuthor & "',N_Popularity=" & v_NPopularity & ",N_Tj=" & v_NTj & ",N_Hdp=" & v_NHdp & ",N_Pic='" & v_NAddTime & "',N_Pics='" & v_Pics & "' Where N_Mark=0 And N_ID=" & ThisID & SqlStr)
            Response.Write("<script>alert('修改成功！');location='Admin_NewsList.aspx';</script>")
        End If
        ' Ending the response here stops further page processing after the alert script has been
        ' written.
        Response.End()
    End Sub
End Class
