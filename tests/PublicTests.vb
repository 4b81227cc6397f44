' The public site (issue 13): home, listings, posting, search, news, web directory, sign-in, registration, Ajax.
Public Class PublicTests
    ' A 1x1 GIF for the picture upload.
    Private Shared ReadOnly Gif As Byte() = Convert.FromBase64String("R0lGODlhAQABAIAAAAAAAP///yH5BAEAAAAALAAAAAABAAEAAAIBRAA7")

    ' The posting form of a leaf category (free of charge for a guest) in the first city, reached as a user
    ' clicks through the category picker; c=1 skips the city picker.
    Private Shared Function OpenForm(ByVal B As Browser, Optional ByVal Free As Boolean = False) As String
        ' Only the first cid link on the city page is used, so every posting in these tests goes
        ' to the same city.
        Dim Cid As String = Regex.Match(B.GetPage("City.aspx"), "cid=(\d+)").Groups(1).Value
        ' Categories are tried in page order. The first form that has the save action is returned,
        ' and when Free is set it must also show the zero charge per listing, so a guest posting
        ' never lands on a charging category.
        For Each Tid As Match In Regex.Matches(B.GetPage("Category.aspx"), "TID=(\d+)")
            Dim Html As String = B.GetPage("InfoAdd.aspx?tid=" & Tid.Groups(1).Value & "&cid=" & Cid & "&c=1")
            If Html.Contains("InfoSave.aspx") AndAlso (Not Free OrElse Html.Contains("每条收费：0")) Then Return Html
        Next
        ' Reached when no category on the picker gives a suitable form, for example when Free is
        ' set and every leaf category charges.
        Throw New Exception("no category to post in")
    End Function

    ' Fills and sends the posting form; returns the form page it was sent from.
    Private Shared Function PostListing(ByVal B As Browser, ByVal Title As String, ByVal ParamArray Fields() As String) As String
        ' Free is asked for exactly when extra fields are passed. In this file they come from the
        ' guest picture test, so a guest posting always gets a free category.
        Dim Html As String = OpenForm(B, Fields.Length > 0)
        ' The action is written relative to the site root and HTML-encoded in the attribute (&amp;
        ' between query parts), so the leading slash is dropped and the entities are decoded
        ' before it is submitted.
        Dim Action As String = HttpUtility.HtmlDecode(Regex.Match(Html, "action=""/(InfoSave\.aspx[^""]*)""").Groups(1).Value)
        ' The fixed title, text and phone pairs come first and Fields are appended after them as
        ' further name/value pairs. The reply must contain the success text, otherwise the
        ' assertion fails here.
        Assert.Contains("发布成功", B.Submit(Action, Html, {"Title", Title, "Text", "Good as new.", "Tel", "13800138000"}.Concat(Fields).ToArray))
        Return Html
    End Function

    ' The id of the listing with this title, found through the search page.
    Private Shared Function ListingID(ByVal B As Browser, ByVal Title As String) As String
        ' The link must be followed directly by the title, so among several search hits only one
        ' whose link text begins with Title is taken. No hit gives an empty id.
        Return Regex.Match(B.GetPage("InfoSearch.aspx?Key=" & Title), "Info\.aspx\?ID=(\d+)"">" & Title).Groups(1).Value
    End Function

    ' A new member signed in on B and the id of a listing he posts.
    Private Shared Function MemberListing(ByVal B As Browser) As String
        NewMember(B)
        ' A unique title keeps listings from earlier runs or other tests from matching the search
        ' in ListingID.
        Dim Title As String = Browser.Unique("Desk")
        PostListing(B, Title)
        Return ListingID(B, Title)
    End Function

    <Fact>
    Public Sub HomePagesOfTheSiteAndOfACity()
        Dim B As New Browser
        Dim Home As String = B.GetPage("Index.aspx")
        Assert.Contains("信息分类", Home)
        Assert.Matches("InfoList\.aspx\?TID=\d+", Home)
        ' Groups(1) is the first city link's URL and Groups(2) its text. The city's heading must
        ' end with that name after a space.
        Dim City As Match = Regex.Match(B.GetPage("City.aspx"), "href=""([^""]*cid=\d+)"">([^<]+)<")
        Assert.Matches("<h1>[^<]* " & City.Groups(2).Value & "</h1>", B.GetPage(City.Groups(1).Value))
    End Sub

    <Fact>
    Public Sub AllCategoriesLinkToTheirListings()
        Dim B As New Browser
        ' The first category link is taken. Its href is HTML-encoded, so it is decoded before
        ' being fetched, and the list's heading must equal the link text.
        Dim Cat As Match = Regex.Match(B.GetPage("Category.aspx"), "href=""/(InfoList\.aspx\?TID=\d+[^""]*)"">([^<]+)<")
        Assert.Contains("<h1>" & Cat.Groups(2).Value & "</h1>", B.GetPage(HttpUtility.HtmlDecode(Cat.Groups(1).Value)))
    End Sub

    <Fact>
    Public Sub MemberPostsAListingShownInItsCategoryWithThePhoneAsImage()
        Dim B As New Browser
        NewMember(B)
        Dim Title As String = Browser.Unique("Bike")
        Dim Form As String = PostListing(B, Title)
        ' The category and city ids are read back from the form's own TID/cid link, which is
        ' written with &amp;. This way the list fetched is the one the listing was posted into.
        Dim List As String = B.GetPage("InfoList.aspx?TID=" & Regex.Match(Form, "TID=(\d+)&amp;cid=(\d+)").Groups(1).Value & "&cid=" & Regex.Match(Form, "TID=(\d+)&amp;cid=(\d+)").Groups(2).Value)
        ' The empty font colour attribute is part of how the list writes a title. The id taken is
        ' the one whose link text begins with Title.
        Dim Id As String = Regex.Match(List, "Info\.aspx\?ID=(\d+)""><font color="""">" & Title).Groups(1).Value
        Dim Page As String = B.GetPage("Info.aspx?ID=" & Id)
        Assert.Contains("<h1>" & Title & "</h1>", Page)
        Assert.Contains("ShowPhone.aspx?Id=" & Id & "&amp;T=1", Page)
        ' Only the first byte is checked. The phone address must return binary data starting with
        ' 0xFF rather than an HTML page.
        Assert.Equal(&HFF, B.GetBytes("ShowPhone.aspx?Id=" & Id & "&T=1")(0))
    End Sub

    <Fact>
    Public Sub GuestPostsAListingWithAPictureFoundBySearch()
        Dim B As New Browser
        ' RanNum is the hidden number on the guest form. The same value goes to the upload address
        ' and later with the listing itself.
        Dim R As String = Regex.Match(OpenForm(B, True), "name=""RanNum"" value=""(\d+)""").Groups(1).Value
        ' The upload page is opened with a GET first, then posted to at the same address.
        B.GetPage("upload.aspx?r=" & R & "&t=1&ID=Pic")
        Dim Up As String = B.Upload("upload.aspx?r=" & R & "&t=1&ID=Pic", "upload", "a.gif", Gif)
        ' The upload reply calls UpReturn with the stored picture path as its second argument. An
        ' empty match means no picture was accepted.
        Dim Pic As String = Regex.Match(Up, "UpReturn\('','([^']+)',1,'Pic'\)").Groups(1).Value
        Assert.NotEqual("", Pic)
        Dim Title As String = Browser.Unique("Sofa")
        PostListing(B, Title, "RanNum", R, "Pic", Pic)
        Assert.Contains(Pic, B.GetPage("Info.aspx?ID=" & ListingID(B, Title)))
        ' Adding x to the unique title gives a key that no listing has, so the search must show
        ' its no-results text.
        Assert.Contains("没有找到相关信息", B.GetPage("InfoSearch.aspx?Key=" & Title & "x"))
    End Sub

    ' A news item posted by the admin in the first news category; returns the category's id.
    Private Shared Function AddNews(ByVal Title As String) As String
        Dim A As Browser = Admin()
        ' The first NID link on the news list gives the category, and the first cid on the city
        ' page gives the city.
        Dim Nid As String = Regex.Match(A.GetPage("NewsList.aspx"), "NewsList\.aspx\?NID=(\d+)").Groups(1).Value
        Dim Cid As String = Regex.Match(A.GetPage("City.aspx"), "cid=(\d+)").Groups(1).Value
        ' The admin form is fetched so that Submit can put the fields over it, with Button1 and
        ' its caption sent as the pressed button.
        A.Submit("Admin/Admin_News.aspx", A.GetPage("Admin/Admin_News.aspx"), "N_Title", Title, "N_Text", "Body of the news.", "CityID", Cid, "NCategoryID", Nid, "Button1", "提交")
        Return Nid
    End Function

    <Fact>
    Public Sub NewsArticleListAndSearch()
        Dim Title As String = Browser.Unique("News"), Nid As String = AddNews(Title)
        Dim B As New Browser
        ' A fresh Browser reads the category list as a visitor would. The id is taken from the
        ' News link whose text begins with Title.
        Dim Id As String = Regex.Match(B.GetPage("NewsList.aspx?NID=" & Nid), "News\.aspx\?ID=(\d+)"">" & Title).Groups(1).Value
        Assert.Contains("Body of the news.", B.GetPage("News.aspx?ID=" & Id))
        Assert.Contains("News.aspx?ID=" & Id, B.GetPage("NewsSearch.aspx?Key=" & Title))
    End Sub

    <Fact>
    Public Sub WebDirectoryShowsItsLinks()
        Dim A As Browser = Admin()
        Dim Cat As String = Browser.Unique("Cat"), Site As String = Browser.Unique("Site")
        ' Each admin page is opened before posting to its add action.
        A.GetPage("Admin/Admin_WebCategory.aspx")
        ' CountRows 0 together with the _0 fields describes a single new row at index 0.
        A.Post("Admin/Admin_WebCategory.aspx?Act=add", "CountRows", "0", "Name_0", Cat, "OrderID_0", "1")
        ' The new category's id is found on a visitor's directory page by its link text.
        Dim Wid As String = Regex.Match(New Browser().GetPage("Web.aspx"), "WID=(\d+)"">" & Cat).Groups(1).Value
        A.GetPage("Admin/Admin_CommonWeb.aspx")
        A.Post("Admin/Admin_CommonWeb.aspx?act=add", "WID", Wid, "C_Name", Site, "C_Url", "http://example.com/", "C_OrderID", "1")
        Assert.Contains(">" & Site & "<", New Browser().GetPage("Web.aspx"))
        Assert.Contains(">" & Site & "<", New Browser().GetPage("WebList.aspx?WID=" & Wid))
    End Sub

    <Fact>
    Public Sub MemberSignsInAndOutInEachForm()
        Dim B As New Browser
        Dim Name As String = NewMember(B)
        Assert.Contains("欢迎您，" & Name, B.GetPage("EmbedLogin.aspx"))
        ' Signing out through the main login page must also clear the embedded form's greeting.
        B.GetPage("login.aspx?act=out")
        Assert.DoesNotContain("欢迎您", B.GetPage("EmbedLogin.aspx"))
        ' The embedded form answers a sign-in with a script that reloads itself, not with a page.
        Assert.Contains("location='EmbedLogin.aspx'", B.Post("EmbedLogin.aspx?act=login", "UserName", Name, "UserPass", MemberPass))
        Assert.Contains("欢迎您，" & Name, B.GetPage("EmbedLogin.aspx"))
        B.GetPage("EmbedLogin.aspx?act=out")
        B.GetPage("AlertLogin.aspx")
        Assert.Contains("parent.AlertLoginReturn(1)", B.Post("AlertLogin.aspx?act=login", "UserName", Name, "UserPass", MemberPass))
        ' C starts without a session. jslogin signs it in from query values alone: up is
        ' Browser.Md5 of the password with 16, and u is Browser.Md5 with 32 of the name, up and a
        ' fixed string joined.
        Dim C As New Browser, Up As String = Browser.Md5(MemberPass, 16)
        C.GetPage("jslogin.aspx?act=logo&un=" & Name & "&up=" & Up & "&u=" & Browser.Md5(Name & Up & "VelroLor", 32))
        Assert.Contains("欢迎您，" & Name, C.GetPage("EmbedLogin.aspx"))
        C.GetPage("login.aspx")
        ' The login page is opened before the wrong password is posted to it.
        Assert.Contains("用户名或密码错误", C.Post("login.aspx?act=login", "UserName", Name, "UserPass", "wrong"))
    End Sub

    ' A stock avatar added in the admin in this place of the list; returns its picture.
    Private Shared Function StockAvatar(ByVal OrderID As String) As String
        ' RanNum is the time to the second (14 digits) followed by 1234, so two calls within one
        ' second share the same value.
        Dim A As Browser = Admin(), RanNum As String = DateTime.Now.ToString("yyyyMMddHHmmss") & "1234"
        A.GetPage("Admin/Admin_UserFaceList.aspx")
        ' The first UpFile/ path in the upload reply, up to a quote, is what the avatar list saves
        ' as F_Pic.
        Dim Pic As String = Regex.Match(A.Upload("upload.aspx?r=" & RanNum & "&t=0&ID=F_Pic", "upload", "f.gif", Gif), "UpFile/[^']+").Value
        A.Post("Admin/Admin_UserFaceList.aspx?act=save", "F_Name", Browser.Unique("f"), "F_Pic", Pic, "F_RanNum", RanNum, "F_OrderID", OrderID)
        Return Pic
    End Function

    <Fact>
    Public Sub RegistrationTakesTheChosenAvatarAndRefusesATakenNameOrEmail()
        StockAvatar("0")
        ' Avatars are added at places 0 and 1, and only the picture of the place 1 avatar is kept
        ' and registered with.
        Dim Pic As String = StockAvatar("1"), B As New Browser
        Assert.Contains("<img src=""/" & Pic & """", B.GetPage("UserCenter/UserReg.aspx"))
        Dim Name As String = NewMember(B, Pic)
        Dim Face As String = Regex.Match(B.GetPage("UserCenter/Index.aspx"), "头像：</td><td><img src=""([^""]+)""").Groups(1).Value
        ' The paths are compared in lower case, so a difference in letter case between the stored
        ' path and the page does not fail the test.
        Assert.Equal(("/" & Pic).ToLower, Face.ToLower)
        ' The face served back must be byte for byte the uploaded GIF.
        Assert.Equal(Gif, B.GetBytes(Face))
        Dim C As New Browser
        Assert.Contains("name=""RanNum""", C.GetPage("UserCenter/UserReg.aspx"))
        ' Reg posts straight to the save page with a fixed password, question and answer, and a
        ' RanNum made from the current time.
        Dim Reg = Function(N As String, E As String) C.Post("UserCenter/UserRegSave.aspx", "UserName", N, "UserPass", "x1", "Email", E, "Question", "q", "Answer", "a", "RanNum", DateTime.Now.ToString("yyyyMMddHHmmss") & "1")
        Assert.Contains("用户名已被占用", Reg(Name, Browser.Unique("e") & "@example.com"))
        Assert.Contains("Email已被占用", Reg(Browser.Unique("n"), Name & "@example.com"))
    End Sub

    <Fact>
    Public Sub RegistrationChecksAnswerByAjax()
        Dim B As New Browser
        Dim Name As String = NewMember(B)
        ' Each check answers the text true or false: a taken name or email gives false, a free
        ' name true, a well-formed phone true.
        Assert.Equal("false", B.GetPage("Ajax/CheckUserName.aspx?UserName=" & Name))
        Assert.Equal("true", B.GetPage("Ajax/CheckUserName.aspx?UserName=" & Browser.Unique("n")))
        Assert.Equal("false", B.GetPage("Ajax/CheckEmail.aspx?Email=" & Name & "@example.com"))
        Assert.Equal("true", B.GetPage("Ajax/CheckTel.aspx?Tel=010-12345678"))
        Assert.Equal("false", B.GetPage("Ajax/CheckTel.aspx?Tel=phone"))
        Assert.NotEqual("", B.GetPage("Ajax/GetVerify.aspx"))
        Assert.Equal("false", B.GetPage("Ajax/CheckVerify.aspx?VerifyA=wrong"))
        ' The captcha image is fetched before the code check, as a form would do.
        B.GetBytes("GetCode.aspx")
        Assert.Equal("false", B.GetPage("Ajax/CheckCode.aspx?Proof=x"))
    End Sub

    <Fact>
    Public Sub FavouritesTakeAListingOnce()
        Dim B As New Browser
        Dim Id As String = MemberListing(B)
        ' A visitor without a session gets 0, the owner's first request 1, and a repeat request 2.
        Assert.Equal("0", New Browser().GetPage("Ajax/InfoFavorites.aspx?ID=" & Id))
        Assert.Equal("1", B.GetPage("Ajax/InfoFavorites.aspx?ID=" & Id))
        Assert.Equal("2", B.GetPage("Ajax/InfoFavorites.aspx?ID=" & Id))
    End Sub

    ' The comment form of a listing and of a news item (both checked by YTGlobal.CheckCode, as are reports and messages).
    <Fact>
    Public Sub MemberCommentsOnAListingAndANewsItem()
        Dim B As New Browser, Title As String = Browser.Unique("Fair")
        Dim Id As String = MemberListing(B)
        AddNews(Title)
        Dim Nid As String = Regex.Match(B.GetPage("NewsSearch.aspx?Key=" & Title), "News\.aspx\?ID=(\d+)").Groups(1).Value
        ' The same comment is posted on the listing and on the news item, each time through the
        ' CommentsSave action read from that page.
        For Each Page As String In {"Info.aspx?ID=" & Id, "News.aspx?ID=" & Nid}
            Dim Action As String = HttpUtility.HtmlDecode(Regex.Match(B.GetPage(Page), "action=""/(CommentsSave\.aspx[^""]*)""").Groups(1).Value)
            Assert.Contains("提交成功", B.Post(Action, "Text", "Well said", "Proof", ReadCaptcha(B)))
        Next
        B.GetBytes("GetCode.aspx")
        ' After a fresh captcha is fetched, a wrong code sent straight to the save address must be
        ' refused.
        Assert.Contains("验证码错误", B.Post("CommentsSave.aspx?T=0&ID=" & Id, "Text", "Wrong code", "Proof", "x"))
        For Each Json As String In {"Ajax/CommentsJSON.aspx?ID=" & Id, "Ajax/CommentsJSON.aspx?t=1&ID=" & Nid}
            Dim Text As String = B.GetPage(Json)
            ' Each thread must count exactly one comment and end with the accepted text, which
            ' shows the refused comment was not stored.
            Assert.StartsWith("{counts:1,", Text)
            Assert.EndsWith(",c_text:""Well said""}]}", Text)
        Next
    End Sub

    <Fact>
    Public Sub VisitorReportsAListingOnceAndTheAdminSeesIt()
        Dim Id As String = MemberListing(New Browser), Why As String = Browser.Unique("Fake")
        Dim B As New Browser
        ' The visitor opens the listing before reporting it.
        B.GetPage("Info.aspx?ID=" & Id)
        Assert.Contains("举报成功", B.Post("ReportSave.aspx?ID=" & Id, "Text", Why, "Proof", ReadCaptcha(B)))
        ' A second report by the same visitor, with a new code, must be refused with the
        ' already-reported text.
        Assert.Contains("您已举报", B.Post("ReportSave.aspx?ID=" & Id, "Text", Why, "Proof", ReadCaptcha(B)))
        ' The pattern is the listing link, anything up to the line end, whitespace, then the
        ' reason cell.
        Assert.Matches("Info\.aspx\?ID=" & Id & """.*\s*<td>" & Why & "</td>", Admin().GetPage("Admin/Admin_InfoReportList.aspx"))
    End Sub

    <Fact>
    Public Sub MemberMessagesTheListingsPoster()
        Dim Poster As New Browser, Id As String = MemberListing(Poster), Title As String = Browser.Unique("Hi")
        Dim B As New Browser, Name As String = NewMember(B)
        Dim Action As String = Regex.Match(B.GetPage("Info.aspx?ID=" & Id), "action=""/(MessageSave\.aspx\?ID=\d+)""").Groups(1).Value
        Assert.Contains("发送成功", B.Post(Action, "Title", Title, "Text", "Is it still for sale?", "Proof", ReadCaptcha(B)))
        ' The poster's inbox row shows the title link followed by the sender's name cell.
        Assert.Contains(">" & Title & "</a></td><td>" & Name & "</td>", Poster.GetPage("UserCenter/UserMessageInBox.aspx"))
    End Sub
End Class
