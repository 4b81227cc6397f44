Imports System.IO

' Site admin, part 4: labels, template styles and their page editors, shop styles and packages,
' links, common phones and web links, ads (Admin/). Template tests edit a copy of the default
' folder made the default for a moment, with the original page kept and a mark added.
Public Class AdminTemplateTests
    ''' <summary>
    ''' The picture bytes are decoded once and shared by every upload in the class.
    ''' </summary>
    Private Shared ReadOnly Gif As Byte() = Convert.FromBase64String("R0lGODlhAQABAIAAAP///wAAACH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==")

    ' A folder under the site's Resource folder on this machine.
    Private Shared Function Resource(ByVal Folder As String) As String
        ' The walk climbs from the test binaries to the first folder holding start.sh. If none is
        ' found, Parent eventually returns Nothing and reading FullName throws.
        Dim Dir As New DirectoryInfo(AppContext.BaseDirectory)
        While Not File.Exists(Path.Combine(Dir.FullName, "start.sh"))
            Dir = Dir.Parent
        End While
        Return Path.Combine(Dir.FullName, "002_VelroLor", "src", "Resource", Folder)
    End Function

    ' The id in "<option value="id">Name</option>" of a list.
    Private Shared Function OptionID(ByVal Html As String, ByVal Name As String) As String
        ' Name is escaped, so its characters match literally. An empty string comes back when no
        ' option carries that text.
        Return Regex.Match(Html, "<option[^>]*value=""(\d+)""[^>]*>" & Regex.Escape(Name) & "<").Groups(1).Value
    End Function

    ' Opens a page editor, adds Mark to the page body (section 3) and saves it as the cache file.
    Private Shared Sub EditPage(ByVal B As Browser, ByVal Editor As String, ByVal Mark As String)
        Dim Html As String = B.GetPage(Editor)
        ' Singleline lets the match span the whole body. The optional newline after the opening
        ' tag is dropped, and HtmlDecode turns entities back into markup before the mark is
        ' inserted.
        Dim Body As String = HttpUtility.HtmlDecode(Regex.Match(Html, "<textarea name=""Template_3""[^>]*>\r?\n?(.*?)</textarea>", RegexOptions.Singleline).Groups(1).Value)
        ' The mark goes just before </body>, and a saved page answers with a script redirect to an
        ' Admin_ page.
        Assert.Contains("location='Admin_", B.Submit(Editor, Html, "Template_3", Body.Replace("</body>", Mark & "</body>"), "Submit", "提交"))
    End Sub

    ' Saves a mark as the database copy of an editor's page, then restores the cache from that copy twice
    ' with the page's old text in the form: the copy, and so the cache, keeps the mark.
    Private Shared Sub SaveAndRestore(ByVal B As Browser, ByVal Editor As String)
        ' Html is fetched once and reused for all three posts, so the two restores carry the
        ' page's old textarea text.
        Dim Html As String = B.GetPage(Editor), Mark As String = Browser.Unique("Saved")
        ' UP 1 saves the mark as the database copy. Each UP 2 then rewrites the cache from that
        ' copy instead of from the posted text.
        For Each Fields As String() In {({"UP", "1", "Template_3", Mark}), ({"UP", "2"}), ({"UP", "2"})}
            Assert.Contains("location='Admin_", B.Submit(Editor, Html, Fields.Concat({"Submit", "提交"}).ToArray))
        Next
        ' The editor shows the mark after two restores, so the restores read the database copy and
        ' not the form.
        Assert.Contains(Mark, B.GetPage(Editor))
    End Sub

    ' Adds a style through Page (Admin_Template or Admin_ComStyle) as a copy of the Default folder
    ' under Folder, and returns its id.
    Private Shared Function NewStyle(ByVal B As Browser, ByVal Page As String, ByVal Folder As String) As String
        ' One unique value serves as both the style's name and its folder.
        Dim Name As String = Browser.Unique("style")
        Assert.Contains("添加成功", B.Post("Admin/" & Page & "?act=add", "T_Name", Name, "T_Folder", Name))
        ' The same name with a different folder is refused as a duplicate.
        Assert.Contains("重复", B.Post("Admin/" & Page & "?act=add", "T_Name", Name, "T_Folder", Name & "b"))
        ' File.Copy does not create directories, so the new folder must already exist after the
        ' add.
        For Each F As String In Directory.GetFiles(Path.Combine(Resource(Folder), "Default"))
            File.Copy(F, Path.Combine(Resource(Folder), Name, Path.GetFileName(F)))
        Next
        ' The new style's ID is read from the option bearing its name on the style page.
        Return OptionID(B.GetPage("Admin/" & Page), Name)
    End Function

    ' Makes style ID the default, returns what Url then shows, and puts the old default back.
    Private Shared Function AsDefault(ByVal B As Browser, ByVal Page As String, ByVal ID As String, ByVal Url As String) As String
        ' The current default is read from the script that presets the Template list's value.
        Dim Old As String = Regex.Match(B.GetPage("Admin/" & Page), "getElementById\('Template'\)\.value='(\d+)'").Groups(1).Value
        B.GetPage("Admin/" & Page & "?act=default&ID=" & ID)
        Try
            ' A fresh browser sees the site as a visitor would, without the admin session.
            Return New Browser().GetPage(Url)
        Finally
            ' The old default is put back even when fetching Url throws.
            B.GetPage("Admin/" & Page & "?act=default&ID=" & Old)
        End Try
    End Function

    ' Shows Mark at the end of the home page through a site style copied from the default one.
    Private Shared Function HomeWith(ByVal B As Browser, ByVal Mark As String) As String
        ' The style is deleted in the Finally block, so a failed edit does not leave it behind.
        Dim ID As String = NewStyle(B, "Admin_Template.aspx", "Template")
        Try
            EditPage(B, "Admin/Admin_TemplateEdit.aspx?ID=" & ID & "&P=index", Mark)
            Return AsDefault(B, "Admin_Template.aspx", ID, "Index.aspx")
        Finally
            Assert.Contains("删除成功", B.GetPage("Admin/Admin_Template.aspx?act=del&ID=" & ID))
        End Try
    End Function

    ' The row ids of an ad list page.
    Private Shared Function AdIDs(ByVal Html As String) As List(Of String)
        ' [1-9]\d* skips a row with ID 0, so A_ID_0 is not counted as an ad.
        Return Regex.Matches(Html, "id=""A_ID_([1-9]\d*)""").Select(Function(m) m.Groups(1).Value).ToList
    End Function

    ' Empties slot 1 of an ad page for city CID, adds an ad with Fields there and returns the home
    ' page of that city, then deletes the ad and checks that the home page no longer has Shown.
    Private Shared Function AdShown(ByVal B As Browser, ByVal Page As String, ByVal CID As String, ByVal Shown As String, ByVal ParamArray Fields() As String) As String
        ' Every ad already in slot 1 for this city is deleted, so the later single-row check sees
        ' only the new ad.
        For Each ID As String In AdIDs(B.GetPage("Admin/" & Page & "?CID=" & CID & "&A_Ads=1"))
            B.GetPage("Admin/" & Page & "?act=del&CID=" & CID & "&A_ID=" & ID)
        Next
        ' The expiry is set 30 days from today in yyyy-MM-dd form, so the ad is live when the home
        ' page is read.
        Dim Expiry As String = DateTime.Today.AddDays(30).ToString("yyyy-MM-dd")
        ' The collection initializer appends its pairs after the copied Fields, so the slot and
        ' expiry come last.
        Dim Add As New List(Of String)(Fields) From {"A_Ads", "1", "A_StopDate", Expiry}
        Assert.Contains("添加成功", B.Post("Admin/" & Page & "?act=add&cid=" & CID, Add.ToArray))
        ' Posting the identical ad again is refused with the duplicate-expiry text.
        Assert.Contains("到期时间重复", B.Post("Admin/" & Page & "?act=add&cid=" & CID, Add.ToArray))
        ' The home page is captured while the ad is live and returned to the caller for its own
        ' checks.
        Dim Home As String = New Browser().GetPage("Index.aspx?cid=" & CID)
        Dim List As String = B.GetPage("Admin/" & Page & "?CID=" & CID & "&A_Ads=1")
        Dim Ids As List(Of String) = AdIDs(List)
        Assert.Single(Ids)
        ' the ad's link (Ad.aspx) leads to its address
        Dim Url As Integer = Add.IndexOf("A_Url")
        If Url >= 0 Then
            Dim Visitor As New Browser
            Visitor.GetPage("Ad.aspx?ID=" & Ids(0))
            ' After Ad.aspx is followed, the browser's final address must equal the ad's saved
            ' URL.
            Assert.Equal(Add(Url + 1), Visitor.LastUrl)
        End If
        ' The list's batch form must post back to the save action for this city.
        Assert.Contains("id=""BatchSubmit"" name=""BatchSubmit"" method=""post"" action=""?act=save&cid=" & CID & """", List)
        ' Adding A_ID turns the same fields into an edit of that ad, with a new description.
        Add.AddRange({"A_ID", Ids(0), "A_Description", "edited"})
        B.Post("Admin/" & Page & "?act=save&cid=" & CID, Add.ToArray)
        Assert.Contains("value=""edited""", B.GetPage("Admin/" & Page & "?CID=" & CID & "&A_Ads=1"))
        Assert.Contains("删除成功", B.GetPage("Admin/" & Page & "?act=del&CID=" & CID & "&A_ID=" & Ids(0)))
        ' After the delete, a fresh home page no longer shows the ad.
        Assert.DoesNotContain(Shown, New Browser().GetPage("Index.aspx?cid=" & CID))
        Return Home
    End Function

    <Fact>
    Public Sub LabelCategoriesAreAddedRenamedAndDeletedWithTheirChildren()
        Dim B As Browser = Admin(), Top As String = Browser.Unique("lc")
        B.GetPage("Admin/Admin_LabelCategory.aspx")
        ' ID=0 adds the category at the top level. The same name is then refused a second time.
        B.Post("Admin/Admin_LabelCategory.aspx?Act=add&ID=0", "T_Name", Top, "T_OrderID", "1")
        Assert.Contains("分类名重复", B.Post("Admin/Admin_LabelCategory.aspx?Act=add&ID=0", "T_Name", Top, "T_OrderID", "1"))
        Dim ID As String = Regex.Match(B.GetPage("Admin/Admin_LabelCategory.aspx"), "name=""T_Name_(\d+)"" value=""" & Top & """").Groups(1).Value
        ' The child is added under the top category's ID.
        B.Post("Admin/Admin_LabelCategory.aspx?Act=add&ID=" & ID, "T_Name", Top & "c", "T_OrderID", "1")
        Assert.Contains("修改成功", B.Post("Admin/Admin_LabelCategory.aspx?Act=edit", "T_ID", ID, "T_Name_" & ID, Top & "x", "T_OrderID_" & ID, "2"))
        Dim Html As String = B.GetPage("Admin/Admin_Label.aspx")
        ' Full-width spaces indent the label page's category list by depth: one for the top
        ' category, two for its child.
        Assert.Contains(">　" & Top & "x<", Html)
        Assert.Contains(">　　" & Top & "c<", Html)
        ' The lambda reuses one label name, so the later add succeeds only if the first label is
        ' gone.
        Dim AddLabel = Function(Category As String) B.Post("Admin/Admin_Label.aspx?act=add", "Add_LCategoryID", Category, "L_Name", Top, "L_Type", "0", "L_Text", "x")
        Assert.Contains("添加成功", AddLabel(ID))
        ' Deleting the top category also removes its child and the label filed in it, so its name
        ' vanishes from the label page.
        Assert.Contains("删除成功", B.GetPage("Admin/Admin_LabelCategory.aspx?Act=del&T_ID=" & ID))
        Assert.DoesNotContain(Top, B.GetPage("Admin/Admin_Label.aspx"))
        ' Re-adding the same label name at the root succeeds, showing the old label was removed.
        Assert.Contains("添加成功", AddLabel("0"))
    End Sub

    <Fact>
    Public Sub LabelIsAddedEditedAndShownOnThePublicPage()
        Dim B As Browser = Admin(), Name As String = Browser.Unique("l").ToLower
        B.GetPage("Admin/Admin_Label.aspx")
        Assert.Contains("添加成功", B.Post("Admin/Admin_Label.aspx?act=add", "Add_LCategoryID", "0", "L_Name", Name, "L_Remark", "r", "L_Type", "0", "L_Text", "<b>first</b>"))
        ' A repeated name and an empty name are each refused.
        Assert.Contains("标签名重复", B.Post("Admin/Admin_Label.aspx?act=add", "Add_LCategoryID", "0", "L_Name", Name, "L_Type", "0", "L_Text", "x"))
        Assert.Contains("标签名不能为空", B.Post("Admin/Admin_Label.aspx?act=add", "Add_LCategoryID", "0", "L_Name", "", "L_Type", "0", "L_Text", "x"))
        Dim Multi As String = Browser.Unique("lm").ToLower
        ' Type 1 takes several texts, posted as L_Text_0 and L_Text_1.
        Assert.Contains("添加成功", B.Post("Admin/Admin_Label.aspx?act=add", "Add_LCategoryID", "0", "L_Name", Multi, "L_Type", "1", "L_Text_0", "a", "L_Text_1", "b"))
        ' The LType=2 list shows the label's placeholder form.
        Assert.Contains("{$my_" & Multi & "$}", B.GetPage("Admin/Admin_Label.aspx?LType=2&Key=" & Multi))
        Dim ID As String = Regex.Match(B.GetPage("Admin/Admin_Label.aspx?Key=" & Name), "Admin_LabelEdit\.aspx\?ID=(\d+)").Groups(1).Value
        Dim Edit As String = "Admin/Admin_LabelEdit.aspx?ID=" & ID
        ' The new text embeds another placeholder and an apostrophe.
        B.Submit(Edit, B.GetPage(Edit), "L_Text", "<i>It's {$cname$} " & Name & "</i>", "Button1", "保存")
        ' The edit page shows the apostrophe encoded and the inner placeholder kept as typed.
        Assert.Contains("It&#39;s {$cname$}", B.GetPage(Edit))
        ' On the home page the inner {$cname$} comes out empty, leaving two spaces between the
        ' words.
        Assert.Contains("<i>It's  " & Name & "</i>", HomeWith(B, "{$my_" & Name & "$}"))
    End Sub

    <Fact>
    Public Sub TemplateStyleIsAddedImportedEditedAndMadeDefault()
        Dim B As Browser = Admin(), Mark As String = Browser.Unique("Mark")
        ' A folder that climbs out with "../" is refused.
        Assert.Contains("模板目录错误", B.Post("Admin/Admin_Template.aspx?act=add", "T_Name", Mark, "T_Folder", "../" & Mark))
        Dim ID As String = NewStyle(B, "Admin_Template.aspx", "Template")
        Try
            ' Nothing follows the update-time label, so the new style has never been written to
            ' the database.
            Assert.Matches("数据库更新时间：</td>", B.GetPage("Admin/Admin_TemplateEdit.aspx?ID=" & ID & "&P=city"))
            SaveAndRestore(B, "Admin/Admin_TemplateEdit.aspx?ID=" & ID & "&P=city")
            Assert.Contains("更新成功", B.GetPage("Admin/Admin_Template.aspx?act=update&ID=" & ID))
            ' After the update the label is followed by a year, which shows the database copy
            ' exists.
            Assert.Matches("数据库更新时间：\d{4}", B.GetPage("Admin/Admin_TemplateEdit.aspx?ID=" & ID & "&P=city"))
            ' the city label in its default mode with an index shows that child of the city given; the news
            ' list with an empty count shows one item at most
            EditPage(B, "Admin/Admin_TemplateEdit.aspx?ID=" & ID & "&P=index", "<p>It's " & Mark & "</p>{$ShowCity(0,0,1,,<i>{@name@}</i>)$}|{$NewsList(0,0,,,<b>{@title@}</b>)$}|")
            ' Only visitors see the new default, and it is switched back right after.
            Dim Home As String = AsDefault(B, "Admin_Template.aspx", ID, "Index.aspx")
            ' The news slot may hold the empty-list text or one bold title, depending on what news
            ' the site has.
            Assert.Matches("<p>It's " & Mark & "</p><i>北京</i>\|(暂无|<b>[^<]*</b>)\|", Home)
            Assert.Contains("信息分类", Home)
            ' The old default is back, so the mark is gone.
            Assert.DoesNotContain(Mark, New Browser().GetPage("Index.aspx"))
            ' A shop style's ID, the first quoted number on that page, is refused by the site
            ' style page.
            Assert.Contains("参数错误", B.GetPage("Admin/Admin_Template.aspx?ID=" & Regex.Match(B.GetPage("Admin/Admin_ComStyle.aspx"), "value='(\d+)'").Groups(1).Value))
        Finally
            Assert.Contains("删除成功", B.GetPage("Admin/Admin_Template.aspx?act=del&ID=" & ID))
        End Try
    End Sub

    <Fact>
    Public Sub ShopStyleIsMadeDefaultAndItsPageShowsOnTheShopDirectory()
        Dim B As Browser = Admin(), Mark As String = Browser.Unique("Mark")
        Dim ID As String = NewStyle(B, "Admin_ComStyle.aspx", "ComStyle")
        Try
            Dim Editor As String = "Admin/Admin_ComStyleEdit.aspx?ID=" & ID & "&P=company"
            ' The shop style editor links back to its own style.
            Assert.Contains("<a href=""Admin_ComStyle.aspx?id=" & ID & """>", B.GetPage(Editor))
            EditPage(B, Editor, "<p>" & Mark & "</p>")
            ' The copied default shop style's company page shows the mark once it is the default.
            Assert.Contains("<p>" & Mark & "</p>", AsDefault(B, "Admin_ComStyle.aspx", ID, "Company.aspx"))
            ' The site template page still marks a default of its own.
            Assert.Contains("（默认模板）", B.GetPage("Admin/Admin_Template.aspx"))
            ' With the old default back, the company page no longer shows the mark.
            Assert.DoesNotContain(Mark, New Browser().GetPage("Company.aspx"))
            SaveAndRestore(B, Editor)
        Finally
            Assert.Contains("删除成功", B.GetPage("Admin/Admin_ComStyle.aspx?act=del&ID=" & ID))
        End Try
    End Sub

    <Fact>
    Public Sub ShopTemplatePackageIsAddedEditedAndShownOnAShopWhenDefault()
        ' A shop is opened so its front page can show the package chosen as default.
        Dim Owner As New Browser
        NewMember(Owner)
        NewShop(Owner)
        Dim Front As String = "Company/Index.aspx?ComID=" & MemberID(Owner)
        Dim B As Browser = Admin(), Name As String = Browser.Unique("pk"), Mark As String = Browser.Unique("Mark")
        ' An empty package name is refused.
        Assert.Contains("模板名或目录名为空", B.Submit("Admin/Admin_AddComTemplate.aspx", B.GetPage("Admin/Admin_AddComTemplate.aspx"), "C_Name", "", "C_Folder", Name, "Button1", "保存"))
        ' The package is added with a fee of 10.
        B.Submit("Admin/Admin_AddComTemplate.aspx", B.GetPage("Admin/Admin_AddComTemplate.aspx"), "C_Name", Name, "C_Folder", Name, "C_Money", "10", "Button1", "保存")
        Dim ID As String = OptionID(B.GetPage("Admin/Admin_ComTemplate.aspx"), Name)
        ' The folder is changed to Name & "b", and the default files are copied into it below.
        B.Submit("Admin/Admin_AddComTemplate.aspx?ID=" & ID, B.GetPage("Admin/Admin_AddComTemplate.aspx?ID=" & ID), "C_Folder", Name & "b", "Button1", "保存")
        Try
            For Each F As String In Directory.GetFiles(Path.Combine(Resource("ComTemplate"), "Default"))
                File.Copy(F, Path.Combine(Resource("ComTemplate"), Name & "b", Path.GetFileName(F)))
            Next
            EditPage(B, "Admin/Admin_ComTemplateEdit.aspx?ID=" & ID & "&P=index", "<p>" & Mark & "</p>")
            ' The current default is the selected option on the package page.
            Dim Old As String = Regex.Match(B.GetPage("Admin/Admin_ComTemplate.aspx"), "selected=""selected"" value=""(\d+)""").Groups(1).Value
            Dim Page As String = B.GetPage("Admin/Admin_ComTemplate.aspx?ID=" & ID)
            B.Submit("Admin/Admin_ComTemplate.aspx?ID=" & ID, Page, "SetDefaultTemplate", "设为默认")
            Try
                ' A visitor's view of the shop front shows the edited index page.
                Assert.Contains("<p>" & Mark & "</p>", New Browser().GetPage(Front))
            Finally
                ' The old default is set again even if the check above fails.
                Page = B.GetPage("Admin/Admin_ComTemplate.aspx?ID=" & Old)
                B.Submit("Admin/Admin_ComTemplate.aspx?ID=" & Old, Page, "SetDefaultTemplate", "设为默认")
            End Try
            Assert.DoesNotContain(Mark, New Browser().GetPage(Front))
            ' The same save-and-restore check is run on the package's index page.
            SaveAndRestore(B, "Admin/Admin_ComTemplateEdit.aspx?ID=" & ID & "&P=index")
        Finally
            Dim Page As String = B.GetPage("Admin/Admin_ComTemplate.aspx?ID=" & ID)
            ' The package is deleted through its own delete button, even after a failure.
            Assert.Contains("删除成功", B.Submit("Admin/Admin_ComTemplate.aspx?ID=" & ID, Page, "DelTemplate", "删除"))
        End Try
        ' Deleting the package also removes its folder.
        Assert.False(Directory.Exists(Path.Combine(Resource("ComTemplate"), Name & "b")))
    End Sub

    <Fact>
    Public Sub ImageLinkIsShownOnTheHomePageUntilDeleted()
        Dim B As Browser = Admin(), Name As String = Browser.Unique("pl")
        ' The random number ties the later upload and saves to this form.
        Dim R As String = Regex.Match(B.GetPage("Admin/Admin_PicLink.aspx"), "name=""L_RanNum"" value=""(\d+)""").Groups(1).Value
        ' Without an uploaded picture and an order field, the save is refused.
        Assert.Contains("非法提交", B.Post("Admin/Admin_PicLink.aspx?act=save&CID=0", "L_ID", "0", "L_RanNum", R, "L_Pic", "UpFile/none.gif", "L_Name", Name, "L_Url", "http://p.example.com/"))
        ' The picture is uploaded under the form's number, and its UpFile path is taken from the
        ' reply.
        Dim Pic As String = Regex.Match(B.Upload("upload.aspx?r=" & R, "upload", "l.gif", Gif), "UpFile/[^']+").Value
        Assert.Contains("添加成功", B.Post("Admin/Admin_PicLink.aspx?act=save&CID=0", "L_ID", "0", "L_RanNum", R, "L_Pic", Pic, "L_Name", Name, "L_Url", "http://p.example.com/", "L_OrderID", "0"))
        Dim ID As String = Regex.Match(B.GetPage("Admin/Admin_PicLink.aspx"), "name=""L_Name_(\d+)"" value=""" & Name & """").Groups(1).Value
        ' Editing posts each field with the row's ID appended.
        B.Post("Admin/Admin_PicLink.aspx?act=edit&CID=0", "L_ID", ID, "L_RanNum_" & ID, R, "L_Pic_" & ID, Pic, "L_Name_" & ID, Name & "x", "L_Url_" & ID, "http://p.example.com/", "L_OrderID_" & ID, "0", "L_CityID_" & ID, "0")
        ' A visitor's home page shows the picture, with the new name as its alt text.
        Assert.Contains("<img src=""" & Pic & """ alt=""" & Name & "x"" />", New Browser().GetPage("Index.aspx"))
        Assert.Contains("删除成功", B.GetPage("Admin/Admin_PicLink.aspx?act=del&CID=0&L_ID=" & ID))
        Assert.DoesNotContain(Name, New Browser().GetPage("Index.aspx"))
    End Sub

    <Fact>
    Public Sub TextLinkOfASubSiteIsShownOnItsHomePage()
        Dim B As Browser = Admin(), Name As String = Browser.Unique("tl")
        B.GetPage("Admin/Admin_WzLink.aspx?CID=1")
        ' An empty name is refused.
        Assert.Contains("非法提交", B.Post("Admin/Admin_WzLink.aspx?act=save&CID=1", "L_ID", "0", "L_Name", "", "L_Url", "http://t.example.com/"))
        B.Post("Admin/Admin_WzLink.aspx?act=save&CID=1", "L_ID", "0", "L_Name", Name, "L_Url", "http://t.example.com/", "L_OrderID", "0")
        Dim ID As String = Regex.Match(B.GetPage("Admin/Admin_WzLink.aspx?CID=1"), "name=""L_Name_(\d+)"" value=""" & Name & """").Groups(1).Value
        ' L_CityID_ set to 1 keeps the link on sub-site 1 while its name and address change.
        B.Post("Admin/Admin_WzLink.aspx?act=edit&CID=1", "L_ID", ID, "L_Name_" & ID, Name & "x", "L_Url_" & ID, "http://t2.example.com/", "L_OrderID_" & ID, "0", "L_CityID_" & ID, "1")
        Assert.Contains("<a href=""http://t2.example.com/"">" & Name & "x</a>", New Browser().GetPage("Index.aspx?cid=1"))
        ' The main home page does not show the sub-site's link.
        Assert.DoesNotContain(Name, New Browser().GetPage("Index.aspx"))
        Assert.Contains("删除成功", B.GetPage("Admin/Admin_WzLink.aspx?act=del&CID=1&L_ID=" & ID))
        Assert.DoesNotContain(Name, New Browser().GetPage("Index.aspx?cid=1"))
    End Sub

    <Fact>
    Public Sub CommonPhoneIsShownOnTheHomePageUntilDeleted()
        Dim B As Browser = Admin(), Name As String = Browser.Unique("tel")
        B.GetPage("Admin/Admin_CommonTel.aspx")
        ' C_Top 1 puts the phone on the home page.
        B.Post("Admin/Admin_CommonTel.aspx?act=add&CID=0", "C_Name", Name, "C_Tel", "12345", "C_Top", "1", "C_OrderID", "0")
        ' A repeated name is refused.
        Assert.Contains("名称重复", B.Post("Admin/Admin_CommonTel.aspx?act=add&CID=0", "C_Name", Name, "C_Tel", "1"))
        Dim ID As String = Regex.Match(B.GetPage("Admin/Admin_CommonTel.aspx"), "name=""C_Name_(\d+)"" value=""" & Name & """").Groups(1).Value
        ' The save changes only the number, so the home page must show the new one.
        B.Post("Admin/Admin_CommonTel.aspx?act=save&CID=0", "C_ID", ID, "C_Name_" & ID, Name, "C_Tel_" & ID, "54321", "C_Top_" & ID, "1", "C_OrderID_" & ID, "0")
        Assert.Contains(Name & " 54321", New Browser().GetPage("Index.aspx"))
        Assert.Contains("删除成功", B.GetPage("Admin/Admin_CommonTel.aspx?act=del&CID=0&C_ID=" & ID))
        Assert.DoesNotContain(Name, New Browser().GetPage("Index.aspx"))
    End Sub

    <Fact>
    Public Sub WebLinkIsEditedAndDeletedInItsCategory()
        Dim B As Browser = Admin(), Cat As String = Browser.Unique("wc"), Name As String = Browser.Unique("wl")
        B.Post("Admin/Admin_WebCategory.aspx?Act=add", "CountRows", "0", "Name_0", Cat, "OrderID_0", "1")
        Dim WID As String = OptionID(B.GetPage("Admin/Admin_CommonWeb.aspx"), Cat)
        ' WID 0 names no category and is refused.
        Assert.Contains("非法提交", B.Post("Admin/Admin_CommonWeb.aspx?act=add&CID=0", "WID", "0", "C_Name", Name, "C_Url", "http://w.example.com/"))
        B.Post("Admin/Admin_CommonWeb.aspx?act=add&CID=0", "WID", WID, "C_Name", Name, "C_Url", "http://w.example.com/", "C_OrderID", "0")
        ' The category holds just this link, so its first name field is the link's row.
        Dim ID As String = Regex.Match(B.GetPage("Admin/Admin_CommonWeb.aspx?WID=" & WID), "name=""C_Name_(\d+)""").Groups(1).Value
        B.Post("Admin/Admin_CommonWeb.aspx?act=save&CID=0", "C_ID", ID, "C_Name_" & ID, Name & "x", "C_Url_" & ID, "http://w2.example.com/", "C_OrderID_" & ID, "0")
        ' The category's public page shows the renamed link.
        Assert.Contains(">" & Name & "x<", New Browser().GetPage("WebList.aspx?WID=" & WID))
        Assert.Contains("删除成功", B.GetPage("Admin/Admin_CommonWeb.aspx?act=del&CID=0&C_ID=" & ID))
        Assert.DoesNotContain(Name, New Browser().GetPage("WebList.aspx?WID=" & WID))
        ' The temporary category is deleted at the end.
        B.GetPage("Admin/Admin_WebCategory.aspx?Act=del&T_ID=" & WID)
    End Sub

    <Fact>
    Public Sub ImageAdOfASubSiteIsShownInItsSlot()
        Dim B As Browser = Admin()
        ' This page carries its random number as RanNum=<digits>, not as a hidden field.
        Dim R As String = Regex.Match(B.GetPage("Admin/Admin_PicAd.aspx?CID=1"), "RanNum=(\d+)").Groups(1).Value
        Dim Pic As String = Regex.Match(B.Upload("upload.aspx?r=" & R, "upload", "a.gif", Gif), "UpFile/[^']+").Value
        ' The address points back into the site and carries R, so the redirect check can compare
        ' the exact URL.
        Dim Home As String = AdShown(B, "Admin_PicAd.aspx", "1", Pic, "A_RanNum", R, "A_Text", Pic, "A_Url", Browser.Url("WebList.aspx?ad=" & R))
        ' The home page links the picture through Ad.aspx, opening in a new window.
        Assert.Matches("<a href=""Ad\.aspx\?ID=\d+"" target=""_blank""><img src=""" & Pic & """", Home)
        ' ID 0 on Ad.aspx is refused.
        Assert.Contains("参数错误", New Browser().GetPage("Ad.aspx?ID=0"))
    End Sub

    <Fact>
    Public Sub TextAndCodeAdsAreShownInTheirSlots()
        Dim B As Browser = Admin(), Text As String = Browser.Unique("ad"), Code As String = "<span>" & Browser.Unique("code") & "</span>"
        ' Slot 99 is refused.
        Assert.Contains("非法提交", B.Post("Admin/Admin_WzAd.aspx?act=add&cid=0", "A_Ads", "99", "A_Text", Text, "A_Url", "http://w.example.com/", "A_StopDate", "2030-01-01"))
        ' The text ad links through Ad.aspx with its text as the link.
        Assert.Matches("<a href=""Ad\.aspx\?ID=\d+"" target=""_blank"">" & Text & "</a>", AdShown(B, "Admin_WzAd.aspx", "0", Text, "A_Text", Text, "A_Url", Browser.Url("WebList.aspx?ad=" & Text)))
        ' A code ad has no URL and shows its markup as given.
        Assert.Contains(Code, AdShown(B, "Admin_DmAd.aspx", "0", Code, "A_Text", Code))
    End Sub

    <Fact>
    Public Sub AdSlotSizeIsSavedForTheTemplate()
        ' Random.Next's upper bound is exclusive, so the width is a three-digit number from 100 to
        ' 998.
        Dim B As Browser = Admin(), W As String = New Random().Next(100, 999).ToString
        B.GetPage("Admin/Admin_AdSize.aspx")
        ' Slot 3's width and height are saved for template 1's picture ads.
        Assert.Contains("修改成功", B.Post("Admin/Admin_AdSize.aspx?act=save&template=1&a_type=0", "A_Ads", "3", "A_W_3", W, "A_H_3", "60"))
        ' Template 1's size page shows the new width.
        Assert.Contains("id=""A_W_3"" value=""" & W & """", B.GetPage("Admin/Admin_AdSize.aspx?template=1&A_Type=0"))
        ' The picture ad page shows the new size as the home-page requirement for slot 3.
        Assert.Contains("首页尺寸要求：" & W & "×60", B.GetPage("Admin/Admin_PicAd.aspx?A_Ads=3"))
        ' An unknown template number is refused.
        Assert.Contains("非法提交", B.Post("Admin/Admin_AdSize.aspx?act=save&template=999999&a_type=0", "A_Ads", "3", "A_W_3", "1", "A_H_3", "1"))
    End Sub
End Class
