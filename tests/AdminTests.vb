' Site admin, part 1: sign-in, frame, settings and the site's structure (Admin/).
Public Class AdminTests
    ''' <summary>
    ''' Password given to every sub-admin that NewAdmin creates and the default that SignedIn signs
    ''' in with; AdminChangesHisNameAndPassword sends it as the original password.
    ''' </summary>
    Private Const Pass As String = "pass1234"

    ' The id that a list page shows for the row whose name field holds Name, e.g. name="T_Name_12" value="x".
    Private Shared Function RowID(ByVal Html As String, ByVal Field As String, ByVal Name As String) As String
        ' Only Name is escaped, so a name with regex characters matches literally, while Field
        ' must be plain text. With no matching row, Groups(1).Value is "" rather than an error;
        ' for example, Field "O_Name" and name="O_Name_7" value="g…" give "7".
        Return Regex.Match(Html, "name=""" & Field & "_(\d+)"" value=""" & Regex.Escape(Name) & """").Groups(1).Value
    End Function

    ' Adds a sub-admin through Admin_Admin.aspx as the super admin and returns his name (password Pass).
    Private Shared Function NewAdmin(ByVal Permissions As String, Optional ByVal CityID As String = "0") As String
        ' Browser.Unique keeps the name apart from earlier runs, so the duplicate-account check
        ' ("帐号重复") never refuses it.
        Dim B As Browser = Admin(), Name As String = Browser.Unique("a")
        ' The form is fetched first so that Submit posts its hidden fields and default inputs.
        ' Only the listed fields are put over them, and CityID is "0" unless a city is given.
        Dim Html As String = B.Submit("Admin/Admin_Admin.aspx", B.GetPage("Admin/Admin_Admin.aspx"), "UserName", Name, "UserPass", Pass, "CityID", CityID, "Permissions", Permissions, "Submit", "保存")
        ' Stops the calling test here if the add was refused, so that no later step runs against
        ' an account that does not exist.
        Assert.Contains("添加成功", Html)
        Return Name
    End Function

    ''' <summary>
    ''' Signs in through the remembered-login cookie rather than the form, so no captcha is read.
    ''' Fetching Index.aspx leaves LastUrl on the admin index, so the next request is sent with it
    ''' as its Referer.
    ''' </summary>
    Private Shared Function SignedIn(ByVal Name As String, Optional ByVal Password As String = Pass) As Browser
        Dim B As New Browser
        B.AdminCookie(Name, Password)
        B.GetPage("Admin/Index.aspx")
        Return B
    End Function

    ' The login form (Admin.AdminLogin): a wrong code or password is sent back to the form, the seeded account gets the frame page.
    <Fact>
    Public Sub AdminSignsInThroughTheLoginForm()
        ' A fresh browser holds no sign-in cookie, so every step below depends on the form alone.
        Dim B As New Browser
        Assert.Contains("name=""Proof""", B.GetPage("Admin/Admin_Login.aspx"))
        ' The lambda's Pass parameter is the login password and hides the class constant of the
        ' same name.
        Dim Login = Function(Pass As String, Proof As String) B.Post("Admin/Admin_Login.aspx?act=login", "UserName", "admin", "UserPass", Pass, "Proof", Proof)
        ' Loads the captcha image in this browser's session before any attempt; the bytes
        ' themselves are thrown away.
        B.GetBytes("GetCode.aspx")
        ' A wrong code is refused even with the right password "admin888", so the code is checked
        ' before the password.
        Assert.Contains("验证码错误", Login("admin888", "x"))
        Assert.Contains("location.href=""Admin_Login.aspx""", Login("wrong", ReadCaptcha(B)))
        ' After the failed attempts nothing is signed in, and the frame page points back to the
        ' login form.
        Assert.Contains("Admin_Login.aspx", B.GetPage("Admin/Index.aspx"))
        ' Each attempt reads the captcha afresh from the browser.
        Assert.Contains("location.href=""index.aspx""", Login("admin888", ReadCaptcha(B)))
        Assert.Contains("src=""Admin_Head.aspx""", B.GetPage("Admin/Index.aspx"))
    End Sub

    <Fact>
    Public Sub AdminSeesTheFrameAndSignsOut()
        Dim B As Browser = Admin()
        Dim Html As String = B.GetPage("Admin/Index.aspx")
        Assert.Contains("src=""Admin_Head.aspx""", Html)
        Assert.Contains("src=""Admin_Main.aspx""", Html)
        Assert.Contains("超级管理员", B.GetPage("Admin/Admin_Head.aspx"))
        Assert.Contains("Admin_Sysset.aspx", B.GetPage("Admin/Admin_Left.aspx"))
        ' After sign-out, Admin_Main answers with a top-level redirect to the login page, which
        ' shows that the sign-in no longer holds.
        B.GetPage("Admin/Admin_Login.aspx?act=out")
        Assert.Contains("top.location.href=""Admin_Login.aspx""", B.GetPage("Admin/Admin_Main.aspx"))
    End Sub

    <Fact>
    Public Sub SettingsAreSavedWithTheFieldsThatHaveNoControl()
        ' Unique values keep the assertions from passing on values left by an earlier run.
        Dim B As Browser = Admin(), Tel As String = Browser.Unique("t"), QQ As String = Browser.Unique("q")
        ' Submit adds WebSet_7 and WebSet_8 even if the page has no input by those names, because
        ' each override is appended after any field with the same key is removed.
        Dim Html As String = B.Submit("Admin/Admin_Sysset.aspx", B.GetPage("Admin/Admin_Sysset.aspx"), "WebSet_7", Tel, "WebSet_8", QQ, "Button1", "保存设置")
        Assert.Contains("value=""" & Tel & """", Html)
        Assert.Contains("name=""WebSet_8"" value=""" & QQ & """", Html)
    End Sub

    <Fact>
    Public Sub OptionGroupsAndValues()
        Dim B As Browser = Admin(), Group As String = Browser.Unique("g")
        ' Loading the list first makes it the Referer of the post that follows; AddTree,
        ' StockAvatars and HelpCategoriesAndArticles do the same.
        B.GetPage("Admin/Admin_Options.aspx")
        Dim Html As String = B.Post("Admin/Admin_Options.aspx?act=add", "Name_0", Group)
        ' The new group's id is read back from the list, and "" means the add did not show up.
        Dim ID As String = RowID(B.GetPage("Admin/Admin_Options.aspx"), "O_Name", Group)
        Assert.NotEqual("", ID)
        ' PostPairs encodes these Chinese values as gb2312, as the site expects.
        B.Post("Admin/Admin_Options1.aspx?act=add&OID=" & ID, "Name_0", "红", "OrderID_0", "1")
        B.Post("Admin/Admin_Options1.aspx?act=add&OID=" & ID, "Name_0", "蓝", "OrderID_0", "2")
        Html = B.GetPage("Admin/Admin_Options1.aspx?OID=" & ID)
        Assert.Contains("value=""红""", Html)
        Assert.Contains("value=""蓝""", Html)
        ' Deleting the group makes its values page answer "参数错误", so its values cannot be reached
        ' through the deleted id.
        Assert.Contains("删除成功", B.GetPage("Admin/Admin_Options.aspx?act=del&O_ID=" & ID))
        Assert.Contains("参数错误", B.GetPage("Admin/Admin_Options1.aspx?OID=" & ID))
    End Sub

    ' Adds two nodes under a new top node of a tree page (the first one named twice in the form) and returns the page of the top node's children.
    Private Shared Function AddTree(ByVal B As Browser, ByVal Page As String, ByVal Key As String, ByVal Field As String, ByVal Top As String) As String
        B.GetPage(Page)
        ' CountRows "0" stands with the single row Name_0, the new top node.
        B.Post(Page & "?Act=add", "CountRows", "0", "Name_0", Top)
        Dim ID As String = RowID(B.GetPage(Page), Field, Top)
        B.GetPage(Page & "?" & Key & "=" & ID)
        ' CountRows "3" goes with rows Name_0 to Name_3. Row 2 is blank and row 3 repeats row 0,
        ' so the callers' Assert.Single on Top & "a" shows that the duplicate is not stored twice.
        B.Post(Page & "?Act=add&" & Key & "=" & ID, "CountRows", "3", "Name_0", Top & "a", "Name_1", Top & "b", "Name_2", "", "Name_3", Top & "a")
        ' The top node's id is returned; callers use it both as the parent key in Ajax pages and
        ' as the delete key.
        Return ID
    End Function

    <Fact>
    Public Sub CategoryTreeShowsNewNodesAtOnce()
        Dim B As Browser = Admin(), Top As String = Browser.Unique("c")
        Dim ID As String = AddTree(B, "Admin/Admin_Category.aspx", "TID", "T_Name", Top)
        Dim Html As String = B.GetPage("Ajax/Category.aspx?ID=" & ID)
        Assert.Single(Regex.Matches(Html, ">" & Top & "a<"))
        Assert.Contains(">" & Top & "b<", Html)
        ' Posting an empty name for an existing node is refused with "非法提交".
        Assert.Contains("非法提交", B.Post("Admin/Admin_Category.aspx?Act=edit", "T_ID", ID, "T_Name_" & ID, ""))
        Assert.Contains("删除成功", B.GetPage("Admin/Admin_Category.aspx?Act=del&T_ID=" & ID))
        ' After the top node is deleted, the Ajax listing for its id no longer shows Top or any
        ' child name built from it.
        Assert.DoesNotContain(Top, B.GetPage("Ajax/Category.aspx?ID=" & ID))
    End Sub

    <Fact>
    Public Sub IndustryProductAndWebCategoryTrees()
        Dim B As Browser = Admin(), Top As String = Browser.Unique("i")
        Dim ID As String = AddTree(B, "Admin/Admin_Industry.aspx", "IID", "I_Name", Top)
        Assert.Single(Regex.Matches(B.GetPage("Ajax/Industry.aspx?ID=" & ID), ">" & Top & "a<"))
        Assert.Contains(">" & Top & "b<", B.GetPage("Ajax/Industry.aspx?ID=" & ID))
        ' Each tree is deleted before the next one is built from the same Top, so no page is left
        ' holding the earlier nodes.
        B.GetPage("Admin/Admin_Industry.aspx?Act=del&I_ID=" & ID)
        ID = AddTree(B, "Admin/Admin_ProductCategory.aspx", "TID", "T_Name", Top)
        Assert.Single(Regex.Matches(B.GetPage("Ajax/AjaxProductcategory.aspx?ID=" & ID), ">" & Top & "a<"))
        Assert.Contains(">" & Top & "b<", B.GetPage("Ajax/AjaxProductcategory.aspx?ID=" & ID))
        B.GetPage("Admin/Admin_ProductCategory.aspx?Act=del&T_ID=" & ID)
        ID = AddTree(B, "Admin/Admin_WebCategory.aspx", "WID", "T_Name", Top)
        ' No Ajax page is checked here; the web category page lists the child as an input value
        ' under the parent's WID.
        Assert.Contains("value=""" & Top & "b""", B.GetPage("Admin/Admin_WebCategory.aspx?WID=" & ID))
        B.GetPage("Admin/Admin_WebCategory.aspx?Act=del&T_ID=" & ID)
    End Sub

    <Fact>
    Public Sub CityTreeKeepsTheTemplateChosenOnAdd()
        Dim B As Browser = Admin(), Name As String = Browser.Unique("city")
        Dim Html As String = B.GetPage("Admin/Admin_City.aspx")
        ' Only the add form is cut out, so Submit posts its fields and not the list rows' inputs
        ' that stand elsewhere on the same page.
        Dim AddForm As String = Regex.Match(Html, "<form[^>]*id=""YTForm"".*?</form>", RegexOptions.Singleline).Value
        Html = B.Submit("Admin/Admin_City.aspx?Act=add", AddForm, "C_Name", Name, "C_Template_0", "1", "C_Mark", "1")
        Html = B.GetPage("Admin/Admin_City.aspx")
        ' The id is the hidden C_ID input that sits in the cell just before this city's name
        ' input.
        Dim ID As String = Regex.Match(Html, "name=""C_ID"" value=""(\d+)"" /></td>\s*<td><input name=""C_Name"" value=""" & Name & """").Groups(1).Value
        ' The slice runs from the city's name to the end of its row, so the check reads only this
        ' city's template select.
        Assert.Contains("<option value=""1"" selected>", Regex.Match(Html, "value=""" & Name & """.*?</tr>", RegexOptions.Singleline).Value)
        Assert.Contains(">" & Name & "<", B.GetPage("Ajax/City.aspx"))
        ' Adding the same name again is refused as a duplicate ("地区名重复").
        Assert.Contains("地区名重复", B.Submit("Admin/Admin_City.aspx?Act=add", AddForm, "C_Name", Name))
        Assert.Contains("非法提交", B.Submit("Admin/Admin_City.aspx?Act=add", AddForm, "C_Name", ""))
        B.GetPage("Admin/Admin_City.aspx?Act=del&C_ID=" & ID)
        Assert.DoesNotContain(Name, B.GetPage("Ajax/City.aspx"))
    End Sub

    <Fact>
    Public Sub StockAvatars()
        ' RanNum is sent both to the upload and to the save, which ties the uploaded picture to
        ' the row being saved.
        Dim B As Browser = Admin(), Name As String = Browser.Unique("f"), RanNum As String = DateTime.Now.ToString("yyyyMMddHHmmss") & "1234"
        B.GetPage("Admin/Admin_UserFaceList.aspx")
        ' The stored path is the text from "UpFile/" up to the next quote in the upload's answer.
        Dim Pic As String = Regex.Match(B.Upload("upload.aspx?r=" & RanNum & "&t=0&ID=F_Pic", "upload", "f.gif", Convert.FromBase64String("R0lGODlhAQABAIAAAP///wAAACH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==")), "UpFile/[^']+").Value
        Assert.DoesNotContain(Name, B.Post("Admin/Admin_UserFaceList.aspx?act=save", "F_Name", "", "F_Pic", Pic, "F_RanNum", RanNum, "F_OrderID", "0"))
        Dim Html As String = B.Post("Admin/Admin_UserFaceList.aspx?act=save", "F_Name", Name, "F_Pic", Pic, "F_RanNum", RanNum, "F_OrderID", "0")
        ' The picture appears exactly once, so the first save with an empty name left no row
        ' behind.
        Assert.Single(Regex.Matches(Html, Regex.Escape(Pic)))
        Dim ID As String = RowID(Html, "F_Name", Name)
        Assert.DoesNotContain(Name, B.GetPage("Admin/Admin_UserFaceList.aspx?act=del&ID=" & ID))
    End Sub

    <Fact>
    Public Sub VerifyQuestionsAndAnswers()
        Dim B As Browser = Admin()
        Dim Html As String = B.GetPage("Admin/Admin_VerifyQA.aspx")
        ' Two questions against one answer are refused, because the lists are separated by "|" and
        ' their counts must match.
        Assert.Contains("问题与答案数量不一致", B.Submit("Admin/Admin_VerifyQA.aspx", Html, "Question", "a|b", "Answer", "x", "Button1", "保存"))
        ' The current lists are read from the textareas, without the line break after the opening
        ' tag, so that they can be written back afterwards.
        Dim Q As String = HttpUtility.HtmlDecode(Regex.Match(Html, "name=""Question""[^>]*>\r?\n?([^<]*)<").Groups(1).Value)
        Dim A As String = HttpUtility.HtmlDecode(Regex.Match(Html, "name=""Answer""[^>]*>\r?\n?([^<]*)<").Groups(1).Value)
        Dim Added As String = B.Submit("Admin/Admin_VerifyQA.aspx", Html, "Question", Q & "|2+2=?", "Answer", A & "|4", "Button1", "保存")
        ' The lists are restored through the Added page, so that this post carries that page's
        ' fresh hidden fields.
        B.Submit("Admin/Admin_VerifyQA.aspx", Added, "Question", Q, "Answer", A, "Button1", "保存")
        Assert.Contains("2+2=?", Added)
    End Sub

    <Fact>
    Public Sub UploadSettings()
        Dim B As Browser = Admin()
        ' A browser without the cookie is sent to the login page.
        Assert.Contains("Admin_Login.aspx", New Browser().GetPage("Admin/Admin_UpSet.aspx"))
        ' Posting __EVENTTARGET as UpSet_3 makes the page post back and redraw itself with the
        ' position fields ("距左").
        Dim Html As String = B.Submit("Admin/Admin_UpSet.aspx", B.GetPage("Admin/Admin_UpSet.aspx"), "UpSet_3", "1", "__EVENTTARGET", "UpSet_3")
        Assert.Contains("距左", Html)
        Html = B.Submit("Admin/Admin_UpSet.aspx", Html, "UpSet_4", "11", "Button1", "保存")
        Assert.Contains("value=""11""", Html)
        ' a watermark is drawn on pictures sent as image/bmp or image/jpeg; an upload sent without a referrer gets its answer
        Dim Plain As New Browser With {.LastUrl = ""}, Bmp As Byte() = Convert.FromBase64String("Qk06AAAAAAAAADYAAAAoAAAAAQAAAAEAAAABABgAAAAAAAQAAAATCwAAEwsAAAAAAAAAAAAAAAD/AA==")
        ' With LastUrl "" no Referer is sent. The match requires an answer that begins with an
        ' empty err and captures the path without its leading slash; it is "" on any other answer.
        Dim Mark As String = Regex.Match(Plain.Upload("upload.aspx?r=" & DateTime.Now.ToString("yyyyMMddHHmmss") & "1", "upload", "w.bmp", Bmp), "^\{'err':'','msg':'/(UpFile/[^']+)").Groups(1).Value
        Assert.NotEqual("", Mark)
        ' Finally writes the settings back even when an assertion fails, so later tests upload
        ' without the watermark settings left switched on.
        Try
            ' UpSet_2 is set to the uploaded picture's path.
            B.Submit("Admin/Admin_UpSet.aspx", Html, "UpSet_0", "1", "UpSet_1", "1", "UpSet_2", Mark, "UpSet_3", "3", "UpSet_4", "0", "UpSet_5", "0", "Button1", "保存")
            ' UploadType is read by each Upload, so it sets the file part's content type for this
            ' and every later upload from B.
            B.UploadType = "image/bmp"
            Assert.Matches("^\{'err':'','msg':'/UpFile/", B.Upload("upload.aspx?r=" & DateTime.Now.ToString("yyyyMMddHHmmss") & "1", "upload", "a.bmp", Bmp))
            B.UploadType = "image/jpeg"
            Dim Jpeg As Byte() = Convert.FromBase64String("/9j/4AAQSkZJRgABAQAAAQABAAD/2wBDAAgGBgcGBQgHBwcJCQgKDBQNDAsLDBkSEw8UHRofHh0aHBwgJC4nICIsIxwcKDcpLDAxNDQ0Hyc5PTgyPC4zNDL/2wBDAQkJCQwLDBgNDRgyIRwhMjIyMjIyMjIyMjIyMjIyMjIyMjIyMjIyMjIyMjIyMjIyMjIyMjIyMjIyMjIyMjIyMjL/wAARCAACAAIDASIAAhEBAxEB/8QAHwAAAQUBAQEBAQEAAAAAAAAAAAECAwQFBgcICQoL/8QAtRAAAgEDAwIEAwUFBAQAAAF9AQIDAAQRBRIhMUEGE1FhByJxFDKBkaEII0KxwRVS0fAkM2JyggkKFhcYGRolJicoKSo0NTY3ODk6Q0RFRkdISUpTVFVWV1hZWmNkZWZnaGlqc3R1dnd4eXqDhIWGh4iJipKTlJWWl5iZmqKjpKWmp6ipqrKztLW2t7i5usLDxMXGx8jJytLT1NXW19jZ2uHi4+Tl5ufo6erx8vP09fb3+Pn6/8QAHwEAAwEBAQEBAQEBAQAAAAAAAAECAwQFBgcICQoL/8QAtREAAgECBAQDBAcFBAQAAQJ3AAECAxEEBSExBhJBUQdhcRMiMoEIFEKRobHBCSMzUvAVYnLRChYkNOEl8RcYGRomJygpKjU2Nzg5OkNERUZHSElKU1RVVldYWVpjZGVmZ2hpanN0dXZ3eHl6goOEhYaHiImKkpOUlZaXmJmaoqOkpaanqKmqsrO0tba3uLm6wsPExcbHyMnK0tPU1dbX2Nna4uPk5ebn6Onq8vP09fb3+Pn6/9oADAMBAAIRAxEAPwDnKKKK948Q/9k=")
            Dim Stored As Byte() = B.GetBytes(Regex.Match(B.Upload("upload.aspx?r=" & DateTime.Now.ToString("yyyyMMddHHmmss") & "1", "upload", "a.jpg", Jpeg), "UpFile/[^']+\.jpg").Value)
            ' The stored file keeps the first two bytes of what was sent but differs from it as a
            ' whole, so the site rewrote the picture.
            Assert.Equal(Jpeg.Take(2), Stored.Take(2))
            Assert.NotEqual(Jpeg, Stored)
        Finally
            B.Submit("Admin/Admin_UpSet.aspx", Html, "UpSet_0", "0", "UpSet_3", "3", "UpSet_4", "10", "Button1", "保存")
        End Try
    End Sub

    <Fact>
    Public Sub SubSiteAdminSetsHisCityAndIsRefusedOtherPages()
        Dim B As Browser = Admin(), City As String = Browser.Unique("sub")
        Dim Html As String = B.GetPage("Admin/Admin_City.aspx")
        ' The city is added with C_Mark "1" and no template chosen.
        B.Submit("Admin/Admin_City.aspx?Act=add", Regex.Match(Html, "<form[^>]*id=""YTForm"".*?</form>", RegexOptions.Singleline).Value, "C_Name", City, "C_Mark", "1")
        Dim CID As String = Regex.Match(B.GetPage("Admin/Admin_City.aspx"), "name=""C_ID"" value=""(\d+)"" /></td>\s*<td><input name=""C_Name"" value=""" & City & """").Groups(1).Value
        ' The sub-admin is bound to the new city through the CityID field.
        Dim S As Browser = SignedIn(NewAdmin("45", CID))
        Assert.Contains(City, S.GetPage("Admin/Admin_Head.aspx"))
        Html = S.GetPage("Admin/Admin_Left.aspx")
        Assert.Contains("Admin_CityAdmin.aspx", Html)
        Assert.DoesNotContain("Admin_Sysset.aspx", Html)
        Assert.Contains("您无权管理系统设置", S.GetPage("Admin/Admin_Sysset.aspx"))
        ' The query asks for city 1, and the check below then opens the page with no CID and finds
        ' the saved phone number there.
        Html = S.Submit("Admin/Admin_CityAdmin.aspx", S.GetPage("Admin/Admin_CityAdmin.aspx?CID=1"), "C_WebSet_7", "010-12345678", "Button1", "保存")
        Assert.Contains("修改成功", Html)
        Assert.Contains("value=""010-12345678""", S.GetPage("Admin/Admin_CityAdmin.aspx"))
        ' The city is deleted at the end; the sub-admin created for it stays.
        B.GetPage("Admin/Admin_City.aspx?Act=del&C_ID=" & CID)
    End Sub

    <Fact>
    Public Sub AdminChangesHisNameAndPassword()
        Dim S As Browser = SignedIn(NewAdmin("21")), Name As String = Browser.Unique("n")
        Dim Html As String = S.GetPage("Admin/Admin_EditPass.aspx")
        ' A wrong original password is refused with "原始密码错误".
        Assert.Contains("原始密码错误", S.Submit("Admin/Admin_EditPass.aspx", Html, "UserName", Name, "OUserPass", "wrong", "NUserPass", "new1234", "NUserPass1", "new1234", "Submit1", "修改"))
        Assert.Contains("修改成功", S.Submit("Admin/Admin_EditPass.aspx", Html, "UserName", Name, "OUserPass", Pass, "NUserPass", "new1234", "NUserPass1", "new1234", "Submit1", "修改"))
        ' Signing in with the new name and password reaches the head page showing that name, so
        ' both changes took effect.
        Assert.Contains(Name, SignedIn(Name, "new1234").GetPage("Admin/Admin_Head.aspx"))
        Dim B As Browser = Admin()
        ' Finds the admin's id through the list filtered by the new name, and deletes him as the
        ' seeded admin.
        B.GetPage("Admin/Admin_AdminList.aspx?act=del&ID=" & Regex.Match(B.GetPage("Admin/Admin_AdminList.aspx?Key=" & Name), "Admin_Admin.aspx\?ID=(\d+)").Groups(1).Value)
    End Sub

    <Fact>
    Public Sub SubAdminsAreListedEditedAndDeleted()
        Dim B As Browser = Admin(), Name As String = NewAdmin("21,22")
        ' The form is fetched again, and the same user name is refused as a duplicate.
        Assert.Contains("帐号重复", B.Submit("Admin/Admin_Admin.aspx", B.GetPage("Admin/Admin_Admin.aspx"), "UserName", Name, "UserPass", Pass, "Permissions", "21", "Submit", "保存"))
        Dim ID As String = Regex.Match(B.GetPage("Admin/Admin_AdminList.aspx?Key=" & Name), "Admin_Admin.aspx\?ID=(\d+)").Groups(1).Value
        Dim Html As String = B.GetPage("Admin/Admin_Admin.aspx?ID=" & ID)
        ' Permissions are stored with a comma at each end, e.g. ",21,22,".
        Assert.Contains("value="",21,22,""", Html)
        Assert.Contains("编辑成功", B.Submit("Admin/Admin_Admin.aspx?ID=" & ID, Html, "Permissions", "21,22,23", "Submit", "保存"))
        Assert.Contains("value="",21,22,23,""", B.GetPage("Admin/Admin_Admin.aspx?ID=" & ID))
        ' An admin who may delete admins deletes only those under him: a peer stays.
        SignedIn(NewAdmin("7,8")).GetPage("Admin/Admin_AdminList.aspx?act=del&ID=" & ID)
        ' The peer's delete request left the account in place.
        Assert.Contains("<td>" & Name & "</td>", B.GetPage("Admin/Admin_AdminList.aspx?Key=" & Name))
        Assert.Contains("删除成功", B.GetPage("Admin/Admin_AdminList.aspx?act=del&ID=" & ID))
        Assert.DoesNotContain("<td>" & Name & "</td>", B.GetPage("Admin/Admin_AdminList.aspx?Key=" & Name))
    End Sub

    <Fact>
    Public Sub HelpCategoriesAndArticles()
        Dim B As Browser = Admin(), Cat As String = Browser.Unique("h"), Title As String = Browser.Unique("help")
        B.GetPage("Admin/Admin_HelpCategory.aspx")
        ' Posted without the form's hidden fields.
        B.Post("Admin/Admin_HelpCategory.aspx?Act=add", "T_Name", Cat, "T_OrderID", "1")
        Dim CatID As String = RowID(B.GetPage("Admin/Admin_HelpCategory.aspx"), "T_Name", Cat)
        Dim Html As String = B.GetPage("Admin/Admin_Help.aspx")
        ' An empty title is refused with "非法提交".
        Assert.Contains("非法提交", B.Submit("Admin/Admin_Help.aspx", Html, "H_CategoryID", CatID, "H_Title", "", "H_Text", "x", "Submit", "保存"))
        Assert.Contains("添加成功", B.Submit("Admin/Admin_Help.aspx", Html, "H_CategoryID", CatID, "H_Title", Title, "H_Text", "先注册，再发布。", "Submit", "保存"))
        ' The article's id comes from its edit link in the category's list.
        Dim ID As String = Regex.Match(B.GetPage("Admin/Admin_HelpList.aspx?HID=" & CatID), "Admin_Help.aspx\?ID=(\d+)"">编辑</a>").Groups(1).Value
        Assert.Contains(Title, B.GetPage("Admin/Admin_HelpList.aspx?HID=" & CatID))
        ' With its category deleted, the article still opens for editing and a link to the category still lists it.
        Assert.Contains("删除成功", B.GetPage("Admin/Admin_HelpCategory.aspx?Act=del&T_ID=" & CatID))
        Assert.Contains(Title, B.GetPage("Admin/Admin_Help.aspx?ID=" & ID))
        Assert.Contains(Title, B.GetPage("Admin/Admin_HelpList.aspx?HID=" & CatID))
        B.GetPage("Admin/Admin_HelpList.aspx?act=del&ID=" & ID)
        ' Deleting the article removes it from the list under the deleted category's id.
        Assert.DoesNotContain(Title, B.GetPage("Admin/Admin_HelpList.aspx?HID=" & CatID))
    End Sub
End Class
