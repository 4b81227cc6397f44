' Shop fronts (Company/), the shop directory pages and the payment notifications, tried as visitors,
' buyers and shop owners do. One shop, opened and filled through the member centre, serves all tests.
Public Class ShopFrontTests
    ''' <summary>
    ''' Pic converts this Base64 text to bytes and uploads them as a.gif, the picture that the photo
    ''' and coupon forms refer to.
    ''' </summary>
    Private Const Gif As String = "R0lGODlhAQABAIAAAAAAAP///yH5BAEAAAAALAAAAAABAAEAAAICRAEAOw=="
    ''' <summary>
    ''' The browser is Shared and keeps the owner's sign-in cookies, so every test in the class
    ''' works on the same shop.
    ''' </summary>
    Private Shared ReadOnly OwnerBrowser As New Browser
    ''' <summary>
    ''' Lazy delays the sign-up and shop creation until a test first needs them and runs them at
    ''' most once, even when tests read it at the same time. Value is the shop name NewShop returns,
    ''' which tests then look for on pages.
    ''' </summary>
    Private Shared ReadOnly Shop As New Lazy(Of String)(Function()
                                                             NewMember(OwnerBrowser)
                                                             Return NewShop(OwnerBrowser)
                                                         End Function)
    ''' <summary>
    ''' MemberID is read through Owner, so reading ShopID first makes Owner's getter create the
    ''' shop. The id found this way is the one tests pass as ComID.
    ''' </summary>
    Private Shared ReadOnly ShopID As New Lazy(Of Integer)(Function() MemberID(Owner))

    ' The shop owner, signed in, with his shop open.
    Private Shared ReadOnly Property Owner As Browser
        Get
            ' Reading Shop.Value here forces the lazy sign-up and shop creation before any caller
            ' uses the browser. It also fails the test at once if NewShop returned an empty name.
            Assert.NotEmpty(Shop.Value)
            Return OwnerBrowser
        End Get
    End Property

    ''' <summary>
    ''' Short name used in the ComID query strings; reading it can trigger the shop's creation
    ''' through Owner.
    ''' </summary>
    Private Shared ReadOnly Property ComID As Integer
        Get
            Return ShopID.Value
        End Get
    End Property

    ' Saves a shop-centre form (UserCenter/<Page>) with its button; Fields by their short control names.
    Private Shared Function Save(ByVal Page As String, ByVal Html As String, ByVal ParamArray Fields() As String) As String
        ' The save button's name and caption go first, because a WebForms postback names the
        ' button that was clicked. Each field gets the ctl00$ContentPlaceHolder1$ prefix the page
        ' uses for its controls, so "P_Name","x" becomes "ctl00$ContentPlaceHolder1$P_Name","x".
        Dim Named As New List(Of String) From {"ctl00$ContentPlaceHolder1$Button1", "保存"}
        ' Fields is read as name/value pairs. With an odd count the loop stops at Length-2, so the
        ' last unpaired name is dropped: for five items, i takes 0 and 2, and item 4 is never
        ' sent.
        For i As Integer = 0 To Fields.Length - 2 Step 2
            Named.Add("ctl00$ContentPlaceHolder1$" & Fields(i))
            Named.Add(Fields(i + 1))
        Next
        ' The caller passes in the form's HTML, fetched earlier, along with the named fields.
        Dim Reply As String = Owner.Submit("UserCenter/" & Page, Html, Named.ToArray)
        ' Each save must answer with the add-success text, so a failed save stops the test here
        ' rather than at a later lookup that comes back empty.
        Assert.Contains("添加成功", Reply)
        Return Reply
    End Function

    ' A picture uploaded for the form whose random number the page holds, as the upload box does (its reply
    ' is a script for the upload frame when the last page was the upload box itself).
    Private Shared Function Pic(ByVal Html As String) As String
        ' The upload URL carries the form's _RanNum hidden value. If the page has none,
        ' Groups(1).Value is empty and r= is sent with no value.
        Dim RanNum As String = Regex.Match(Html, "_RanNum"" value=""(\d+)""").Groups(1).Value
        ' The pattern accepts two reply shapes: 'msg':'…' or a script call UpReturn('…','…'), from
        ' which it takes the second quoted argument. The captured text goes into the form's
        ' picture field; if neither shape matches, an empty string is returned.
        Return Regex.Match(Owner.Upload("upload.aspx?r=" & RanNum, "upload", "a.gif", Convert.FromBase64String(Gif)), "(?:'msg':'|UpReturn\('[^']*',')([^']+)'").Groups(1).Value
    End Function

    ' A new shop category of type T (0 product, 1 news, 3 photos), its id read back from the shop-category select.
    Private Shared Function Category(ByVal Page As String, ByVal T As Integer) As String
        ' A unique name lets the regex below pick out this category and not one made by another
        ' test.
        Dim Name As String = Browser.Unique("c")
        ' TID=0 with Act=add posts a new top-level category with order 0. The reply is not
        ' checked, so a failure shows up as an empty id below.
        Owner.Post("UserCenter/" & Page & "?TID=0&Act=add", "T_Name", Name, "T_OrderID", "0")
        ' The Ajax select lists the shop's categories of type T for UID ComID. The id comes from
        ' the option whose text starts with Name, so T must match the page: 1 for news, 3 for
        ' photos.
        Return Regex.Match(Owner.GetPage("Ajax/AjaxProduct.aspx?T=" & T & "&UID=" & ComID), "value=""(\d+)"">" & Name).Groups(1).Value
    End Function

    Private Shared Function AddProduct(ByVal Name As String) As String
        ' The first option value listed for P=0&ID=0 becomes the product's site category.
        Dim Site As String = Regex.Match(Owner.GetPage("Ajax/AjaxProductcategory.aspx?P=0&ID=0"), "value=""(\d+)""").Groups(1).Value
        ' The price 12.5 is what the product test expects to see shown as ￥12.50.
        Save("ComProduct.aspx", Owner.GetPage("UserCenter/ComProduct.aspx"), "P_Name", Name, "P_CategoryID", Site, "P_Price", "12.5", "P_Text", "新鲜到货")
        ' The id comes from the shop's product-list link whose text starts with Name. It is empty
        ' if the product is not listed.
        Return Regex.Match(Owner.GetPage("Company/ProductList.aspx?ComID=" & ComID), "Product.aspx\?ID=(\d+)"">" & Name).Groups(1).Value
    End Function

    ' A member who signs in on a browser of his own.
    Private Shared Function Visitor() As Browser
        ' A fresh browser keeps this member's cookies apart from the owner's session.
        Dim B As New Browser
        NewMember(B)
        Return B
    End Function

    ' Shop ordering and its Alipay option turned on in the admin settings (off in a fresh site).
    Private Shared Sub EnableOrders()
        Dim A As Browser = Admin()
        Dim Html As String = A.GetPage("Admin/Admin_Sysset.aspx")
        ' These settings are site-wide and two tests call this. The form is posted only if either
        ' box is unchecked, and it then turns both on.
        If Regex.IsMatch(Html, "name=""WebSet_56"" checked") AndAlso Regex.IsMatch(Html, "name=""WebSet_57"" checked") Then Exit Sub
        A.Submit("Admin/Admin_Sysset.aspx", Html, "WebSet_56", "on", "WebSet_57", "on", "Button1", "保存设置")
    End Sub

    ' The shop's order option (1 order form, 2 with Alipay) set through the shop's own edit form.
    Private Shared Sub OrderOption(ByVal Open As String)
        ' The Alipay partner, key and email are posted with the order option so that option 2 has
        ' account details. The edit must answer with the change-success text.
        Assert.Contains("修改成功", Owner.Submit("UserCenter/ComEdit.aspx?act=save", Owner.GetPage("UserCenter/ComEdit.aspx"), "comproductorderopen", Open,
                                                 "AlipayPartner", "2088000000000000", "AlipayKey", "testkey", "AlipayEmail", "pay@example.com"))
    End Sub

    <Fact>
    Public Sub ShopHomeShowsTheShopItsMenuAndProducts()
        Dim Name As String = Browser.Unique("p")
        AddProduct(Name)
        ' A new Browser carries no cookies, so the front is seen as a signed-out visitor sees it.
        Dim Html As String = New Browser().GetPage("Company/?ComID=" & ComID)
        Assert.Contains(">" & Shop.Value & "</h1>", Html)
        Assert.Contains("We sell things.", Html)
        Assert.Contains("/Company/comments.aspx?ComID=" & ComID, Html)
        Assert.Contains(Name, Html)
        ' Visitors of two shops at once each see their own shop.
        Dim Other As New Browser
        NewMember(Other)
        ' Names and IDs are parallel arrays: index 0 is the shared shop and index 1 is a second
        ' shop under another member.
        Dim Names As String() = {Shop.Value, NewShop(Other)}, IDs As Integer() = {ComID, MemberID(Other)}
        ' Twenty requests run at once and alternate between the two shops: even i asks for ComID,
        ' odd i for the other shop. WhenAll keeps the order of its tasks, so Fronts(3) must show
        ' Names(1).
        Dim Fronts As String() = Task.WhenAll(Enumerable.Range(0, 20).Select(Function(i) Task.Run(Function() New Browser().GetPage("Company/?ComID=" & IDs(i Mod 2))))).Result
        For i As Integer = 0 To 19
            Assert.Contains(">" & Names(i Mod 2) & "</h1>", Fronts(i))
        Next
    End Sub

    <Fact>
    Public Sub AboutPagesListAndShow()
        Dim Title As String = Browser.Unique("a")
        Save("ComAbout.aspx", Owner.GetPage("UserCenter/ComAbout.aspx"), "A_Title", Title, "A_Text", "十年老店")
        Dim B As New Browser
        Dim Html As String = B.GetPage("Company/About.aspx?ComID=" & ComID)
        Assert.Contains("We sell things.", Html)
        ' The item id is taken from the list link whose text starts with the unique title.
        Dim ID As String = Regex.Match(Html, "ID=(\d+)"">" & Title).Groups(1).Value
        Html = B.GetPage("Company/About.aspx?ComID=" & ComID & "&ID=" & ID)
        Assert.Contains("<h3>" & Title & "</h3>", Html)
        Assert.Contains("十年老店", Html)
    End Sub

    <Fact>
    Public Sub ContactPageShowsTheShopsContacts()
        Dim Html As String = New Browser().GetPage("Company/Contact.aspx?ComID=" & ComID)
        Assert.Contains("联系人：Li", Html)
        Assert.Contains("电话：010-12345678", Html)
        Assert.Contains("地址：Main Street 1", Html)
    End Sub

    <Fact>
    Public Sub NewsListAndNewsItem()
        Dim Cat As String = Category("ComNewsCategory.aspx", 1)
        Dim T1 As String = Browser.Unique("n"), T2 As String = Browser.Unique("n")
        For Each T As String In {T1, T2}
            ' Each body includes its own title, so the item page check can tell T2 from T1.
            Save("ComNews.aspx", Owner.GetPage("UserCenter/ComNews.aspx"), "N_Title", T, "N_ComCategoryID", Cat, "N_Text", "开业大吉 " & T)
        Next
        Dim B As New Browser
        Dim Html As String = B.GetPage("Company/NewsList.aspx?ComID=" & ComID & "&TID=" & Cat)
        Assert.Contains(T1, Html)
        Html = B.GetPage("Company/News.aspx?ID=" & Regex.Match(Html, "News.aspx\?ID=(\d+)"">" & T2).Groups(1).Value)
        Assert.Contains("<h2>" & T2 & "</h2>", Html)
        Assert.Contains("开业大吉 " & T2, Html)
    End Sub

    <Fact>
    Public Sub AlbumAndPhotoWithItsNeighbour()
        Dim Cat As String = Category("ComPhotosCategory.aspx", 3)
        Dim T1 As String = Browser.Unique("f"), T2 As String = Browser.Unique("f")
        For Each T As String In {T1, T2}
            ' The form page is fetched fresh for each photo, because Pic reads its _RanNum and
            ' Save posts from it.
            Dim Html As String = Owner.GetPage("UserCenter/ComPhotos.aspx")
            Save("ComPhotos.aspx", Html, "P_Title", T, "P_ComCategoryID", Cat, "P_Text", "店面 " & T, "P_Pic", Pic(Html))
        Next
        Dim B As New Browser
        Dim List As String = B.GetPage("Company/PhotosList.aspx?ComID=" & ComID)
        Assert.Contains(T1, List)
        ' In the photo list an img tag sits between the link and the title, so the pattern skips
        ' over it.
        Dim Photo As String = B.GetPage("Company/Photos.aspx?ID=" & Regex.Match(List, "Photos.aspx\?ID=(\d+)""><img[^>]*> " & T2).Groups(1).Value)
        Assert.Contains("<h2>" & T2 & "</h2>", Photo)
        ' The page for T2 must name T1 as the next photo, so the front shows the photo added
        ' earlier after the later one.
        Assert.Contains("下一张：" & T1, Photo)
    End Sub

    <Fact>
    Public Sub ProductListProductAndSearchAcrossShops()
        Dim N1 As String = Browser.Unique("p"), N2 As String = Browser.Unique("p")
        AddProduct(N1)
        Dim ID As String = AddProduct(N2)
        Dim B As New Browser
        Assert.Contains(N1, B.GetPage("Company/ProductList.aspx?ComID=" & ComID))
        Dim Html As String = B.GetPage("Company/Product.aspx?ID=" & ID)
        Assert.Contains("<h2>" & N2 & "</h2>", Html)
        Assert.Contains("价格：￥12.50", Html)
        ' The site-wide product search by N2 must list it with this shop's name and leave out N1.
        ' The unique names keep one from matching the other.
        Html = B.GetPage("ComProductList.aspx?Key=" & N2)
        Assert.Contains(">" & N2 & "</a>", Html)
        Assert.Contains(">" & Shop.Value & "</a>", Html)
        Assert.DoesNotContain(N1, Html)
    End Sub

    <Fact>
    Public Sub CouponListCouponAndPublicCouponList()
        Dim Title As String = Browser.Unique("q")
        Dim Html As String = Owner.GetPage("UserCenter/ComCoupons.aspx")
        ' Preview and main picture are two separate uploads against the same _RanNum. The stop
        ' date is one year from today.
        Save("ComCoupons.aspx", Html, "C_Title", Title, "C_Text", "凭券九折", "C_PreviewPic", Pic(Html), "C_Pic", Pic(Html), "C_StopDate", Today.AddYears(1).ToString("yyyy-MM-dd"))
        Dim B As New Browser
        ' Searching for the title plus "x" must not return the coupon, which shows that Key
        ' filters the list.
        Assert.DoesNotContain(Title, B.GetPage("Company/CouponsList.aspx?ComID=" & ComID & "&Key=" & Title & "x"))
        Html = B.GetPage("Company/CouponsList.aspx?ComID=" & ComID)
        Html = B.GetPage("Company/Coupons.aspx?ID=" & Regex.Match(Html, "Coupons.aspx\?ID=(\d+)"">" & Title).Groups(1).Value)
        Assert.Contains("凭券九折", Html)
        ' "\/" makes the slash literal instead of the culture's date separator, and M/d prints
        ' month and day without leading zeros.
        Assert.Contains("有效期至 " & Today.AddYears(1).ToString("yyyy\/M\/d"), Html)
        Html = B.GetPage("ComCouponsList.aspx?Key=" & Title)
        Assert.Contains(">" & Title & "</a>", Html)
    End Sub

    <Fact>
    Public Sub DirectoryByIndustryAndChannelHome()
        Dim B As New Browser
        ' Searched by its own name within industry 1, the shop must be listed.
        Assert.Contains(">" & Shop.Value & "</a>", B.GetPage("ComList.aspx?IID=1&Key=" & Shop.Value))
        Assert.Contains("生活服务 商铺", B.GetPage("ComList.aspx?IID=1"))
        Dim Home As String = B.GetPage("Company.aspx")
        Assert.Contains("ComList.aspx?IID=1"">生活服务</a>", Home)
        ' The channel home must link the shop's front by ComID with its name as the link text.
        Assert.Contains("ComID=" & ComID & """>" & Shop.Value & "</a>", Home)
        Assert.Contains("ComProductList.aspx?TID=1"">数码产品</a>", B.GetPage("ComProduct.aspx"))
    End Sub

    <Fact>
    Public Sub OrderFormPlacesAnOrder()
        EnableOrders()
        ' Option 1 turns on the plain order form; EnableOrders must already have opened ordering
        ' site-wide.
        OrderOption("1")
        Dim Name As String = Browser.Unique("p")
        Dim ID As String = AddProduct(Name)
        Dim Buyer As Browser = Visitor()
        ' The product's order page must contain a save action for this product, written with &amp;
        ' as the HTML escapes it.
        Assert.Contains("ProductOrder.aspx?ID=" & ID & "&amp;act=save", Buyer.GetPage("Company/ProductOrder.aspx?ID=" & ID))
        Assert.Contains("预订成功", Buyer.Post("Company/ProductOrder.aspx?ID=" & ID & "&act=save", "quantity", "2", "LogisticsType", "快递", "realname", "张三",
                                            "tel", "010-66668888", "mobile", "13800138000", "add", "长安街1号", "zip", "100000", "text", "请尽快发货"))
        ' The row must show the product with quantity 2, and the ordered status must appear later
        ' on the same line, because '.' does not cross line breaks.
        Assert.Matches("<td>" & Name & "</td><td>2</td>.*已下单", Buyer.GetPage("UserCenter/UserProductOrder.aspx"))
    End Sub

    <Fact>
    Public Sub AlipayOrderGoesToTheGatewayAndAForgedNoticeLeavesItUnpaid()
        EnableOrders()
        ' Option 2 adds Alipay, so saving the order returns a gateway form instead of a success
        ' message.
        OrderOption("2")
        Dim ID As String = AddProduct(Browser.Unique("p"))
        Dim Buyer As Browser = Visitor()
        Dim Form As String = Buyer.Post("Company/ProductOrder.aspx?ID=" & ID & "&act=save", "quantity", "1", "realname", "李四", "tel", "010-66668888",
                                        "mobile", "13800138000", "add", "长安街2号", "zip", "100000")
        Assert.Contains("id=""alipaysubmit""", Form)
        ' The gateway form's out_trade_no is the order number, used below to forge a notice.
        Dim OrderNo As String = Regex.Match(Form, "name=""out_trade_no"" value=""(\d+)""").Groups(1).Value
        ' A notice sent from a new browser with a bad signature must get the plain reply "fail".
        Assert.Equal("fail", New Browser().Post("notify_url.aspx", "out_trade_no", OrderNo, "trade_no", "2026001", "trade_status", "WAIT_BUYER_PAY",
                                                "notify_id", "1", "sign", "forged", "sign_type", "MD5"))
        ' CInt removes any leading zeros so the number matches how the list prints it. The order
        ' must not appear there in a cell.
        Assert.DoesNotContain("<td>" & CInt(OrderNo) & "</td>", Buyer.GetPage("UserCenter/UserProductOrder.aspx"))
    End Sub

    <Fact>
    Public Sub TopUpNoticesWithoutAValidSignatureAreRefused()
        Dim Member As Browser = Visitor()
        ' T=1 with Money 50 starts a top-up; the reply carries the gateway link with out_trade_no.
        Dim Link As String = Member.Post("UserCenter/UserRecharge.aspx?T=1", "Money", "50")
        Dim RechargeID As String = Regex.Match(Link, "out_trade_no=(\d+)").Groups(1).Value
        Assert.NotEmpty(RechargeID)
        Dim Gateway As New Browser
        Assert.Equal("fail", Gateway.Post("AlipayNotify.aspx", "out_trade_no", RechargeID, "trade_no", "2026002", "trade_status", "TRADE_SUCCESS",
                                          "total_fee", "50", "notify_id", "1", "sign", "forged", "sign_type", "MD5"))
        ' The second notify page uses its own field names and answers a bad signature with the
        ' signature-failure text.
        Assert.Equal("签名验证失败", Gateway.Post("CncardNotify.aspx", "c_mid", "1", "c_order", RechargeID, "c_orderamount", "50", "c_ymd", Today.ToString("yyyyMMdd"),
                                             "c_transnum", "1", "c_succmark", "Y", "c_moneytype", "0", "c_signstr", "forged"))
        ' A refused notice must not add the top-up to the member's recharge list.
        Assert.DoesNotContain("<td>" & RechargeID & "</td>", Member.GetPage("UserCenter/UserRechargeList.aspx"))
    End Sub

    ' A review, refused with a wrong code (YTGlobal.CheckCode, as the guestbook and quick order use it) and once it is in for the day.
    <Fact>
    Public Sub ReviewIsListedAndOnlyOneADay()
        ' NewMember returns the name that the review list shows.
        Dim B As New Browser, Name As String = NewMember(B), Text As String = Browser.Unique("很好")
        Dim Page As String = "Company/Comments.aspx?ComID=" & ComID
        ' All four ratings are 5, which the list shows as (5分).
        Dim Review = Function(Proof As String) B.Post(Page & "&act=save", "Comments_0", "5", "Comments_1", "5", "Comments_2", "5", "Comments_3", "5", "Text", Text, "Proof", Proof)
        ' B also opens a shop of its own. Its front is checked after each refused post to confirm
        ' that shop still shows its name.
        Dim Other As String = NewShop(B), OtherFront As String = "Company/?ComID=" & MemberID(B)
        B.GetPage(Page)
        ' Loading the page and then the code image gives B's session a code to check against, so
        ' "x" is refused as a wrong code.
        B.GetBytes("GetCode.aspx")
        Assert.Contains("验证码错误", Review("x"))
        Assert.Contains(Other, New Browser().GetPage(OtherFront))
        Dim Guest As New Browser
        Guest.GetPage(Page)
        ' The guest sends the correct code but a wrong password, so the post fails at sign-in
        ' instead.
        Assert.Contains("用户名或密码错误", Guest.Post(Page & "&act=save", "UserName", Name, "UserPass", "wrong", "Text", Text, "Proof", ReadCaptcha(Guest)))
        Assert.Contains(Other, New Browser().GetPage(OtherFront))
        Assert.Contains("点评成功", Review(ReadCaptcha(B)))
        ' A second review from the same member on the same day is refused, even with a correct
        ' code.
        Assert.Contains("每天只能点评一次", Review(ReadCaptcha(B)))
        Assert.Contains(Name & "（5分）：" & Text, New Browser().GetPage(Page))
    End Sub

    <Fact>
    Public Sub GuestbookMessageIsListed()
        Dim B As New Browser, Text As String = Browser.Unique("周末营业吗")
        Dim Page As String = "Company/Message.aspx?ComID=" & ComID
        ' The page is opened first, so the same browser session holds the code that ReadCaptcha
        ' reads.
        B.GetPage(Page)
        Assert.Contains("留言成功", B.Post(Page & "&act=save", "Message", Text, "Contact", "13800138000", "Proof", ReadCaptcha(B)))
        Assert.Contains(Text & "（13800138000，", B.GetPage(Page))
    End Sub

    <Fact>
    Public Sub QuickOrderReachesTheShopOwner()
        Dim Product As String = Browser.Unique("p"), ID As String = AddProduct(Product)
        Dim B As New Browser, Buyer As String = NewMember(B)
        ' The product page must hold the quick-order form posting to this product's Ajax save
        ' page.
        Assert.Contains("Ajax/ProductOrderSave.aspx?ID=" & ID, B.GetPage("Company/Product.aspx?ID=" & ID))
        Assert.Contains("订单提交成功", B.Post("Ajax/ProductOrderSave.aspx?ID=" & ID, "quantity", "3", "realname", "王五", "tel", "010-66668888",
                                          "mobile", "13800138000", "add", "长安街3号", "text", "", "Proof", ReadCaptcha(B)))
        ' After the order, the product page counts the 3 items ordered.
        Assert.Contains("已订购 3", B.GetPage("Company/Product.aspx?ID=" & ID))
        ' The owner's order list must show the product, quantity 3 and the buyer's name in one
        ' row.
        Assert.Contains("<td>" & Product & "</td><td>3</td><td>" & Buyer & "</td>", Owner.GetPage("UserCenter/ComProductOrder.aspx"))
    End Sub
End Class
