' Site admin, part 2 (issue 8): listings, news, members, site messages and points.
Public Class AdminContentTests
    ' A guest posts a listing in the seeded city and category; returns its id from the admin list.
    Private Shared Function PostListing(ByVal Title As String, Optional ByVal B As Browser = Nothing) As String
        B = If(B, New Browser)
        ' RanNum is a 14-digit yyyyMMddHHmmss stamp followed by "1234", giving 18 digits, so each
        ' post carries a value that changes from second to second.
        Assert.Contains("发布成功", B.Post("InfoSave.aspx?TID=1&cid=1", "Title", Title, "Text", "Almost new.", "StopDate", "30",
                                        "RanNum", DateTime.Now.ToString("yyyyMMddHHmmss") & "1234"))
        ' The admin list is read through a separate admin browser and searched by title, and RowID
        ' takes the first row. The title therefore has to single out this listing. If nothing
        ' matches, the result is an empty string.
        Return RowID(Admin().GetPage("Admin/Admin_InfoList.aspx?Key=" & Title))
    End Function

    ' The id in the first list row (the hidden ID field of the batch form).
    Private Shared Function RowID(ByVal Html As String) As String
        ' Only the first match is used. When no row exists, Groups(1).Value is an empty string,
        ' and the tests compare against "" to prove that a listing is absent from a filtered list.
        Return Regex.Match(Html, "name=""ID"" value=""(\d+)""").Groups(1).Value
    End Function

    ' Opens a page with a server form and sends it with its button.
    Private Shared Function Send(ByVal A As Browser, ByVal Path As String, ByVal ParamArray Fields() As String) As String
        ' The page is fetched first and its HTML is handed to Submit with the caller's fields.
        ' Button1 is appended after those fields, so callers never pass it themselves.
        Return A.Submit(Path, A.GetPage(Path), Fields.Concat({"Button1", "ok"}).ToArray)
    End Function

    Private Shared Function MemberID(ByVal A As Browser, ByVal Name As String) As String
        Return Regex.Match(A.GetPage("Admin/Admin_UserList.aspx?Key=" & Name), "Admin_UserEdit\.aspx\?ID=(\d+)").Groups(1).Value
    End Function

    <Fact>
    Public Sub ListingsAreFilteredApprovedAndGivenAnExpiry()
        Dim A As Browser = Admin(), T As String = Browser.Unique("Bike"), Id As String = PostListing(T)
        Dim List As String = "Admin/Admin_InfoList.aspx?Key=" & T
        ' This save sends no Mark_ field, only the stop date. Afterwards the listing shows the new
        ' date under Mark=1 and is absent under Mark=2.
        A.Post(List & "&act=save", "ID", Id, "StopDate_" & Id, "2030-01-02")
        Assert.Contains("value=""2030-01-02""", A.GetPage(List & "&Mark=1"))
        Assert.Equal("", RowID(A.GetPage(List & "&Mark=2")))
        ' Sending Mark_<id>=1 in the same batch save moves the listing into the Mark=2 filter.
        A.Post(List & "&act=save", "ID", Id, "Mark_" & Id, "1", "StopDate_" & Id, "2030-01-02")
        ' A listing posted by a fresh browser matches IsUser=1 and not IsUser=2.
        Assert.Equal(Id, RowID(A.GetPage(List & "&Mark=2&IsUser=1")))
        Assert.Equal("", RowID(A.GetPage(List & "&IsUser=2")))
    End Sub

    <Fact>
    Public Sub ListingGoesToTheRecycleBinBackAndAway()
        Dim A As Browser = Admin(), T As String = Browser.Unique("Sofa"), Id As String = PostListing(T)
        ' Deleting from the list does not remove the listing outright. It leaves the list, and the
        ' recycler offers a restore link that ends in the exact id and a closing quote.
        A.GetPage("Admin/Admin_InfoList.aspx?act=del&ID=" & Id)
        Assert.Equal("", RowID(A.GetPage("Admin/Admin_InfoList.aspx?Key=" & T)))
        Assert.Contains("act=restore&ID=" & Id & """", A.GetPage("Admin/Admin_InfoRecycler.aspx?Key=" & T))
        A.GetPage("Admin/Admin_InfoRecycler.aspx?act=restore&ID=" & Id)
        Assert.Equal(Id, RowID(A.GetPage("Admin/Admin_InfoList.aspx?Key=" & T)))
        A.GetPage("Admin/Admin_InfoList.aspx?act=del&ID=" & Id)
        ' The listing is deleted from the list again first, because the recycler can only delete
        ' what is in it. After the recycler delete, it is gone from both pages.
        A.GetPage("Admin/Admin_InfoRecycler.aspx?act=del&ID=" & Id)
        Assert.DoesNotContain("ID=" & Id & """", A.GetPage("Admin/Admin_InfoRecycler.aspx?Key=" & T))
        Assert.Equal("", RowID(A.GetPage("Admin/Admin_InfoList.aspx?Key=" & T)))
    End Sub

    <Fact>
    Public Sub ListingIsEditedThroughItsTemplateAndKeepsATitle()
        Dim A As Browser = Admin(), T As String = Browser.Unique("Desk"), Id As String = PostListing(T)
        ' The form is fetched once and reused for all three submits. Each submit therefore starts
        ' from the stored values and overrides only the named fields, with Mark sent every time.
        Dim Form As String = A.GetPage("Admin/Admin_InfoEdit.aspx?ID=" & Id)
        Assert.Contains("value=""" & T & """", Form)
        Dim Save As String = "Admin/Admin_InfoEdit.aspx?ID=" & Id & "&act=save"
        ' A title of spaces only is rejected like an empty one.
        Assert.Contains("标题不能为空", A.Submit(Save, Form, "Title", "  ", "Mark", "1"))
        Assert.Contains("Email不合法", A.Submit(Save, Form, "Email", "no-mail", "Mark", "1"))
        Assert.Contains("修改成功", A.Submit(Save, Form, "Title", T & "x", "Tel", "010-87654321", "Mark", "1"))
        Assert.Contains("value=""010-87654321""", A.GetPage("Admin/Admin_InfoEdit.aspx?ID=" & Id))
        ' After a successful save with Mark=1, the listing appears under Mark=2 with the new
        ' title.
        Assert.Equal(Id, RowID(A.GetPage("Admin/Admin_InfoList.aspx?Mark=2&Key=" & T & "x")))
    End Sub

    <Fact>
    Public Sub BiddingIsSwitchedOnOnlyWithADateAhead()
        Dim A As Browser = Admin(), T As String = Browser.Unique("Car"), Id As String = PostListing(T)
        Dim Page As String = "Admin/Admin_InfoCharges.aspx?ID=" & Id
        ' A browser that has not logged in gets the admin login page instead of the form.
        Assert.Contains("Admin_Login.aspx", New Browser().GetPage(Page))
        ' A stop date in the past still returns the submit text, but the listing does not enter
        ' the Bidding=1 list.
        Assert.Contains("提交成功", Send(A, Page, "Bidding", "5", "BiddingStopDate", "2001-01-01"))
        Assert.Equal("", RowID(A.GetPage("Admin/Admin_InfoList.aspx?Bidding=1&Key=" & T)))
        ' A date nine days ahead, formatted yyyy-MM-dd, switches bidding on. The form then shows
        ' the stored amount of 5.
        Assert.Contains("提交成功", Send(A, Page, "Bidding", "5", "BiddingStopDate", DateTime.Today.AddDays(9).ToString("yyyy-MM-dd")))
        Assert.Equal(Id, RowID(A.GetPage("Admin/Admin_InfoList.aspx?Bidding=1&Key=" & T)))
        Assert.Contains("value=""5""", A.GetPage(Page))
    End Sub

    ' A member comments twice on a listing (T=0) or news item (T=1); the admin withdraws approval
    ' of the older comment and deletes the newer one.
    Private Shared Sub ModerateComments(ByVal Page As String, ByVal T As String, ByVal Id As String)
        ' T "0" selects the I_ID query key, and any other value selects N_ID.
        Dim A As Browser = Admin(), B As New Browser, Key As String = If(T = "0", "I_ID", "N_ID")
        NewMember(B)
        For Each Text As String In {"First word", "Second word"}
            ' Each comment needs a captcha answer read through the same browser B that posts it.
            Assert.Contains("提交成功", B.Post("CommentsSave.aspx?T=" & T & "&ID=" & Id, "Text", Text, "Proof", ReadCaptcha(B)))
        Next
        Dim List As String = "Admin/" & Page & "?" & Key & "=" & Id
        ' The list shows the newest comment first. Ids(0) is therefore "Second word" and Ids(1) is
        ' "First word", and exactly two are expected.
        Dim Ids = Regex.Matches(A.GetPage(List), "name=""ID"" value=""(\d+)""").Select(Function(m) m.Groups(1).Value).ToArray
        Assert.Equal(2, Ids.Length)
        ' Both ids go in one comma-separated ID field, but only Ids(0) carries its Mark_ box. The
        ' save leaves Ids(0) checked and Ids(1) unchecked.
        A.Post(List & "&Act=save", "ID", Ids(0) & "," & Ids(1), "Mark_" & Ids(0), "1")
        Dim Html As String = A.GetPage(List)
        Assert.Contains("name=""Mark_" & Ids(0) & """ value=""1"" checked", Html)
        ' The unchecked box is matched by its exact markup, including the two spaces before "/>".
        Assert.Contains("name=""Mark_" & Ids(1) & """ value=""1""  />", Html)
        A.GetPage(List & "&Act=del&ID=" & Ids(0))
        ' Deleting Ids(0) removes "Second word", which confirms that the newer comment came first.
        Assert.DoesNotContain("Second word", A.GetPage(List))
        Assert.Equal("参数错误", A.Post("Admin/" & Page & "?Act=save", "ID", "x"))
        Assert.Equal("参数错误", A.GetPage("Admin/" & Page & "?Act=del&ID=1,x"))
    End Sub

    <Fact>
    Public Sub ListingCommentsAreApprovedAndDeleted()
        ModerateComments("Admin_InfoCommentsList.aspx", "0", PostListing(Browser.Unique("Lamp")))
    End Sub

    <Fact>
    Public Sub NewsCommentsAreApprovedAndDeleted()
        ModerateComments("Admin_NewsCommentsList.aspx", "1", AddNews(Admin(), Browser.Unique("Fair")))
    End Sub

    <Fact>
    Public Sub AbuseReportIsListedAndDeleted()
        ' The listing is posted and reported through the same browser B, whose captcha is read for
        ' the report. R is the text later looked for in the report list.
        Dim A As Browser = Admin(), B As New Browser, Id As String = PostListing(Browser.Unique("Vase"), B), R As String = Browser.Unique("Fake")
        Assert.Contains("举报成功", B.Post("ReportSave.aspx?ID=" & Id, "Text", R, "Proof", ReadCaptcha(B)))
        ' The first cell holds the report id, and the link must end in exactly this listing id
        ' followed by a quote, so a longer id cannot match.
        Dim Row As Match = Regex.Match(A.GetPage("Admin/Admin_InfoReportList.aspx"), "<tr><td>(\d+)</td><td><a href=""../Info.aspx\?ID=" & Id & """")
        Assert.True(Row.Success)
        ' The report is deleted by its own id, not the listing id.
        A.GetPage("Admin/Admin_InfoReportList.aspx?act=del&ID=" & Row.Groups(1).Value)
        Assert.DoesNotContain(R, A.GetPage("Admin/Admin_InfoReportList.aspx"))
    End Sub

    ' News with a category read from the category page; returns its id from the list.
    Private Shared Function AddNews(ByVal A As Browser, ByVal Title As String, ByVal ParamArray Fields() As String) As String
        ' Uses the first category id on the category page. It is empty if the page lists none.
        Dim Cat As String = Regex.Match(A.GetPage("Admin/Admin_NewsCategory.aspx"), "N_Name_(\d+)").Groups(1).Value
        ' Extra fields follow the base ones, so callers can add flags such as N_Tj or override a
        ' base value.
        Assert.Contains("添加成功", Send(A, "Admin/Admin_News.aspx", {"N_Title", Title, "NCategoryID", Cat, "N_Text", "Town news."}.Concat(Fields).ToArray))
        Return Regex.Match(A.GetPage("Admin/Admin_NewsList.aspx?Key=" & Title), "Admin_News\.aspx\?ID=(\d+)").Groups(1).Value
    End Function

    <Fact>
    Public Sub NewsIsAddedAndEditedAndNeedsATitle()
        Dim A As Browser = Admin(), T As String = Browser.Unique("News")
        ' An empty title is rejected with the "illegal submit" text before anything is saved.
        Assert.Contains("非法提交", Send(A, "Admin/Admin_News.aspx", "N_Title", "", "NCategoryID", "1", "N_Text", "x"))
        Dim Id As String = AddNews(A, T)
        Assert.Contains("修改成功", Send(A, "Admin/Admin_News.aspx?ID=" & Id, "N_Title", T & "y", "N_Hdp", "on"))
        ' Searching with Key=T still finds the title T&"y", and the Hdp=1 filter includes the item
        ' after N_Hdp was set.
        Assert.Contains(">" & T & "y<", A.GetPage("Admin/Admin_NewsList.aspx?Hdp=1&Key=" & T))
    End Sub

    <Fact>
    Public Sub NewsListPagesOnWithItsFilterAndRecyclesKeepingIt()
        Dim A As Browser = Admin(), T As String = Browser.Unique("Pg"), Ids As New List(Of String)
        ' Twenty-one items fill a 20-row page and spill exactly one item onto page 2.
        For i As Integer = 1 To 21
            Ids.Add(AddNews(A, T & "-" & i, "N_Tj", "on"))
        Next
        Dim List As String = "Admin/Admin_NewsList.aspx?Tj=1&Key=" & T
        Dim First As String = A.GetPage(List)
        Assert.Equal(20, Regex.Matches(First, "Admin_News\.aspx\?ID=").Count)
        ' The page-2 link keeps both the Tj filter and the key.
        Assert.Contains("Tj=1&amp;Key=" & T & "&amp;page=2", First)
        Dim Second As String = A.GetPage(List & "&page=2")
        ' The first item added lands alone on page 2, since the list runs newest first. The ">"
        ' and "<" around the title keep "-1" from matching "-10" through "-19".
        Assert.Contains(">" & T & "-1<", Second)
        Assert.Equal(1, Regex.Matches(Second, "Admin_News\.aspx\?ID=").Count)
        Assert.Contains("location='?Tj=1&Hdp=0&", A.GetPage(List & "&act=del&ID=" & Ids(0)))
        Dim Bin As String = "Admin/Admin_NewsRecycler.aspx?Tj=1&Key=" & T
        Assert.Contains(">" & T & "-1<", A.GetPage(Bin))
        Assert.Contains("location='?Tj=1&Hdp=0&", A.GetPage(Bin & "&act=restore&ID=" & Ids(0)))
        Assert.Contains(">" & T & "-1<", A.GetPage(List & "&page=2"))
        A.GetPage(List & "&act=del&ID=" & Ids(1))
        Assert.Contains("删除成功", A.GetPage(Bin & "&act=del&ID=" & Ids(1)))
        Assert.DoesNotContain(">" & T & "-2<", A.GetPage(Bin))
    End Sub

    <Fact>
    Public Sub NewsCategoriesAreAddedRenamedAndDeleted()
        Dim A As Browser = Admin(), N As String = Browser.Unique("Cat")
        A.Post("Admin/Admin_NewsCategory.aspx?Act=add&NID=0", "N_Name", N, "N_OrderID", "9")
        ' Adding the same name again is refused with the duplicate-name text.
        Assert.Contains("分类名重复", A.Post("Admin/Admin_NewsCategory.aspx?Act=add&NID=0", "N_Name", N, "N_OrderID", "9"))
        ' The new category's id is found by the input whose value equals N.
        Dim Id As String = Regex.Match(A.GetPage("Admin/Admin_NewsCategory.aspx"), "N_Name_(\d+)"" value=""" & N & """").Groups(1).Value
        ' Editing posts N_ID together with per-row fields named N_Name_<id> and N_OrderID_<id>.
        Assert.Contains("修改成功", A.Post("Admin/Admin_NewsCategory.aspx?Act=edit", "N_ID", Id, "N_Name_" & Id, N & "z", "N_OrderID_" & Id, "9"))
        Assert.Contains("value=""" & N & "z""", A.GetPage("Admin/Admin_NewsCategory.aspx"))
        Assert.Contains("删除成功", A.GetPage("Admin/Admin_NewsCategory.aspx?Act=del&N_ID=" & Id))
        ' Checking for N also covers the renamed N&"z", since that name contains N.
        Assert.DoesNotContain(N, A.GetPage("Admin/Admin_NewsCategory.aspx"))
    End Sub

    <Fact>
    Public Sub MemberIsEditedThroughItsTemplateAndRecycled()
        Dim A As Browser = Admin(), B As New Browser, Name As String = NewMember(B), Id As String = MemberID(A, Name)
        ' The listing is posted through B, so it belongs to this member.
        Dim T As String = Browser.Unique("Lamp"), Info As String = PostListing(T, B)
        Dim Form As String = A.GetPage("Admin/Admin_UserEdit.aspx?ID=" & Id)
        Dim Save As String = "Admin/Admin_UserEdit.aspx?ID=" & Id & "&act=save"
        ' The member form uses a lowercase "mark" field, unlike the listing form.
        Assert.Contains("Email不合法", A.Submit(Save, Form, "Email", "no-mail", "mark", "1"))
        Assert.Contains("修改成功", A.Submit(Save, Form, "RealName", "王五", "mark", "1", "authemail", "2"))
        ' After the save, the member appears under Mark=2 with the new real name.
        Assert.Contains(">王五<", A.GetPage("Admin/Admin_UserList.aspx?Mark=2&Key=" & Name))
        A.GetPage("Admin/Admin_UserList.aspx?Act=del&ID=" & Id)
        Assert.Equal("", MemberID(A, Name))
        Assert.Contains(">" & Name & "<", A.GetPage("Admin/Admin_UserRecycler.aspx?Key=" & Name))
        A.GetPage("Admin/Admin_UserRecycler.aspx?Act=restore&ID=" & Id)
        ' A member who is recycled and then restored keeps the same id.
        Assert.Equal(Id, MemberID(A, Name))
        ' The member's listing is still found under Mark=2 after the recycle and restore.
        Assert.Equal(Info, RowID(A.GetPage("Admin/Admin_InfoList.aspx?Mark=2&Key=" & T)))
    End Sub

    <Fact>
    Public Sub PurgedMemberTakesHisListingsAlong()
        Dim A As Browser = Admin(), B As New Browser, Name As String = NewMember(B), T As String = Browser.Unique("Lamp")
        Dim Info As String = PostListing(T, B), Id As String = MemberID(A, Name)
        ' The member's listing is found by IsUser=2 and its owner's UserID.
        Assert.Equal(Info, RowID(A.GetPage("Admin/Admin_InfoList.aspx?IsUser=2&UserID=" & Id)))
        A.GetPage("Admin/Admin_UserList.aspx?Act=del&ID=" & Id)
        A.GetPage("Admin/Admin_UserRecycler.aspx?Act=del&ID=" & Id)
        Assert.DoesNotContain(">" & Name & "<", A.GetPage("Admin/Admin_UserRecycler.aspx?Key=" & Name))
        ' After the member is purged from the recycler, the listing's edit page returns the
        ' parameter-error text, so the listing went with its owner.
        Assert.Contains("参数错误", A.GetPage("Admin/Admin_InfoEdit.aspx?ID=" & Info))
    End Sub

    <Fact>
    Public Sub MessageIsSentListedEditedAndDeleted()
        Dim A As Browser = Admin(), Name As String = NewMember(New Browser), T As String = Browser.Unique("Msg")
        ' An empty title is refused.
        Assert.Contains("非法提交", Send(A, "Admin/Admin_SendMessage.aspx", "usertype", "1", "username", Name, "m_title", "", "m_text", "Hi"))
        ' "." stands for the unknown characters around nobody_x. One unknown name in a
        ' comma-separated list is reported by name.
        Assert.Matches("用户.nobody_x.发送失败", Send(A, "Admin/Admin_SendMessage.aspx", "usertype", "1", "username", Name & ",nobody_x", "m_title", T, "m_text", "Hello & welcome, 5<6"))
        ' The upper-cased name still finds the member, so the lookup here ignores case.
        Assert.DoesNotContain("发送失败", Send(A, "Admin/Admin_SendMessage.aspx", "usertype", "1", "username", UCase(Name), "m_title", T, "m_text", "Hello & welcome, 5<6"))
        ' R filters the message list by the recipient's member id.
        Dim List As String = A.GetPage("Admin/Admin_MessageList.aspx?R=" & MemberID(A, Name))
        Assert.Contains(">" & T & "<", List)
        Dim Id As String = Regex.Match(List, "Admin_EditMessage\.aspx\?ID=(\d+)").Groups(1).Value
        Assert.Contains("编辑成功", Send(A, "Admin/Admin_EditMessage.aspx?ID=" & Id, "M_Title", T & "e"))
        ' The text is stored as typed and HTML-encoded on display: "&" becomes &amp; and "<"
        ' becomes &lt;.
        Assert.Contains("Hello &amp; welcome, 5&lt;6</textarea>", A.GetPage("Admin/Admin_EditMessage.aspx?ID=" & Id))
        Assert.Contains(">" & T & "e<", A.GetPage("Admin/Admin_MessageList.aspx?Key=" & T))
        A.GetPage("Admin/Admin_MessageList.aspx?act=del&ID=" & Id)
        Assert.DoesNotContain(">" & T & "e<", A.GetPage("Admin/Admin_MessageList.aspx?Key=" & T))
    End Sub

    <Fact>
    Public Sub PointsAreGrantedAndDeductedAndLogged()
        Dim A As Browser = Admin(), Name As String = NewMember(New Browser), C As String = Browser.Unique("c")
        ' Zero points are refused.
        Assert.Contains("非法提交", Send(A, "Admin/Admin_Virtual.aspx", "usertype", "1", "username", Name, "Virtual", "0", "Cause", C))
        Assert.Matches("用户.nobody_x.发送失败", Send(A, "Admin/Admin_Virtual.aspx", "usertype", "1", "username", Name & ",nobody_x", "Virtual", "7", "Cause", C & "+"))
        Assert.Contains("发送成功", Send(A, "Admin/Admin_Virtual.aspx", "usertype", "1", "username", Name, "VirtualType", "1", "Virtual", "2", "Cause", C & "-"))
        Dim Log As String = A.GetPage("Admin/Admin_UserPointsRecord.aspx?Way=2&Key=" & Name)
        Assert.Contains(">" & C & "-<", Log)
        Assert.DoesNotContain(">" & C & "+<", Log)
        Assert.Contains(">" & C & "+<", A.GetPage("Admin/Admin_UserPointsRecord.aspx?Way=1&Key=" & Name))
        ' The recharge list filtered by Way=1 and this member still renders its table header.
        Assert.Contains("<th>充值时间</th>", A.GetPage("Admin/Admin_UserRechargeList.aspx?Way=1&Key=" & Name))
    End Sub
End Class
