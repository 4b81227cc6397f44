' Running a shop from the member centre (UserCenter/Com*.aspx, master ComMaster): one test per job, tried as
' the owner does it, with what he adds checked on the shop centre's lists and on his shop front (Company/).
Public Class ShopCentreTests
    ''' <summary>
    ''' Base64 of the picture that Save and the logo upload send for every picture field. It is
    ''' decoded at each upload.
    ''' </summary>
    Private Const Png As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAADElEQVR4nGP4z8AAAAMBAQDJ/pLvAAAAAElFTkSuQmCC"
    ''' <summary>
    ''' Built on first use from a new member who then opens a shop. Every test that uses Owner
    ''' shares this browser and shop, so what they add piles up and each test works with unique
    ''' names.
    ''' </summary>
    Private Shared ReadOnly Owned As New Lazy(Of Browser)(Function()
                                                              Dim B As New Browser
                                                              NewMember(B)
                                                              NewShop(B)
                                                              Return B
                                                          End Function)
    ''' <summary>
    ''' The owner's member id is read once. Front uses it as the ComID of his shop.
    ''' </summary>
    Private Shared ReadOnly OwnerID As New Lazy(Of Integer)(Function() MemberID(Owner))

    ' The owner of one shop shared by the tests, signed in.
    Private Shared ReadOnly Property Owner As Browser
        Get
            Return Owned.Value
        End Get
    End Property

    ' His shop front page P (Company/P?ComID=..., with more query in Q) as a visitor sees it.
    Private Shared Function Front(ByVal P As String, Optional ByVal Q As String = "") As String
        ' A new Browser for each call, so the page is seen without the owner's session. Q is
        ' appended after ComID, so it must start with &.
        Return New Browser().GetPage("Company/" & P & "?ComID=" & OwnerID.Value & Q)
    End Function

    ' None of Texts shows any more on his shop front page P.
    Private Shared Sub Gone(ByVal P As String, ByVal ParamArray Texts() As String)
        Dim Html As String = Front(P)
        For Each T As String In Texts
            Assert.DoesNotContain(T, Html)
        Next
    End Sub

    ' The owner deletes through the shop-centre link Url.
    Private Shared Sub Deleted(ByVal Url As String)
        ' The delete is a plain GET, and its reply must carry the deleted message.
        Assert.Contains("删除成功", Owner.GetPage("UserCenter/" & Url))
    End Sub

    ' Opens UserCenter/Page, puts the given fields (short control names; "^Name" = a picture uploaded for the
    ' form) over the server form and presses its button; returns the reply.
    Private Shared Function Save(ByVal B As Browser, ByVal Page As String, ByVal ParamArray Fields() As String) As String
        ' The page is fetched first so that Submit can fill that form.
        Dim Html As String = B.GetPage("UserCenter/" & Page)
        ' Button1 is always sent, with the value x, as the pressed button. Every given name gets
        ' the master page's ContentPlaceHolder1 prefix.
        Dim Named As New List(Of String) From {"ctl00$ContentPlaceHolder1$Button1", "x"}
        ' Fields are read as name/value pairs. With five entries, i runs over 0 and 2, so a
        ' trailing name without a value is ignored.
        For i As Integer = 0 To Fields.Length - 2 Step 2
            Dim Value As String = Fields(i + 1)
            ' A value of ^ is replaced by an upload: the RanNum from the form's upload link is
            ' reused, the PNG is sent, and the UpFile path from the reply becomes the value. It is
            ' empty if nothing matches.
            If Value = "^" Then
                Dim RanNum As String = Regex.Match(Html, "upload\.aspx\?r=(\d+)").Groups(1).Value
                Value = Regex.Match(B.Upload("upload.aspx?r=" & RanNum & "&t=0", "upload", "a.png", Convert.FromBase64String(Png)), "UpFile/[\w/.-]+").Value
            End If
            Named.AddRange({"ctl00$ContentPlaceHolder1$" & Fields(i), Value})
        Next
        ' The reply is returned without a check, so each caller asserts its own message.
        Return B.Submit("UserCenter/" & Page, Html, Named.ToArray)
    End Function

    ' Adds a shop category on Page (ComNewsCategory, ComPhotosCategory, ComProductCategory) and returns its id.
    Private Shared Function NewCategory(ByVal Page As String, ByVal Name As String) As String
        ' The category is added under TID 0, and the new id is read back from the T_Name_<id>
        ' input whose value begins with Name.
        Owner.Post("UserCenter/" & Page & "?TID=0&Act=add", "T_Name", Name, "T_OrderID", "1")
        Return Regex.Match(Owner.GetPage("UserCenter/" & Page), "T_Name_(\d+)"" value=""" & Name).Groups(1).Value
    End Function

    ' The id a shop-centre list links to for the item with this title.
    Private Shared Function IdOf(ByVal Html As String, ByVal Title As String) As String
        ' The id is the checkbox value of a list row. Tags, or number cells with an optional tag,
        ' may stand between it and the title. Title is placed in the pattern as it is.
        Return Regex.Match(Html, "value=""(\d+)"" /></td><td>(<[^>]*>|\d+</td><td>(<[^>]*>)?)*" & Title).Groups(1).Value
    End Function

    <Fact>
    Public Sub ShopIsOpenedForAFeeAndItsProfileEdited()
        ' A new member and shop rather than Owner, so the opening fee in the points record belongs
        ' to this test.
        Dim B As New Browser
        NewMember(B)
        Dim Name As String = NewShop(B)
        Assert.Contains("value=""" & Name & """", B.GetPage("UserCenter/ComEdit.aspx"))
        Assert.Contains("开通商铺收费", B.GetPage("UserCenter/UserPointsdetails.aspx?T=1"))
        Assert.Contains("留言反馈", B.GetPage("UserCenter/ComMenu.aspx"))
        Dim NewName As String = Browser.Unique("Shop"), Form As String = B.GetPage("UserCenter/ComEdit.aspx")
        ' The logo upload reuses the RanNum from the edit form's upload link, as Save does for ^
        ' fields.
        Dim Logo As String = Regex.Match(B.Upload("upload.aspx?r=" & Regex.Match(Form, "upload\.aspx\?r=(\d+)").Groups(1).Value & "&t=0", "upload", "logo.png", Convert.FromBase64String(Png)), "UpFile/[\w/.-]+").Value
        ' The profile posts to act=save with plain field names, unlike the prefixed controls that
        ' Save sends.
        Assert.Contains("修改成功", B.Submit("UserCenter/ComEdit.aspx?act=save", Form, "ComName", NewName, "ComFax", "010-7654321", "ComLogo", Logo))
        Dim Html As String = New Browser().GetPage("Company/Contact.aspx?ComID=" & MemberID(B))
        Assert.Contains(NewName, Html)
        Assert.Contains("010-7654321", Html)
        ' On the contact page, the logo appears as the heading's background.
        Assert.Contains("<h1 style=""background:url('/" & Logo & "')", Html)
    End Sub

    <Fact>
    Public Sub MenuItemsAreAddedRenamedAndDeleted()
        Dim Name As String = Browser.Unique("menu")
        ' The new menu item links to an outside address in a new window.
        Owner.Post("UserCenter/ComMenu.aspx?TID=0&Act=add", "T_Name", Name, "T_OrderID", "20", "T_Target", "_blank", "T_Selcoltype", "0", "T_Url", "http://partner.example.com/")
        Dim ID As String = Regex.Match(Owner.GetPage("UserCenter/ComMenu.aspx"), "T_Name_(\d+)"" value=""" & Name).Groups(1).Value
        Assert.Contains("<a href=""http://partner.example.com/"" target=""_blank"">" & Name & "</a>", Front(""))
        ' Every field of the edit is keyed by the item's id. Switching T_Selcoltype to news must
        ' make the front link point at the shop's news list with target _self.
        Assert.Contains("修改成功", Owner.Post("UserCenter/ComMenu.aspx?TID=0&Act=edit", "T_ID", ID, "T_Name_" & ID, Name & "x", "T_OrderID_" & ID, "20", "T_Target_" & ID, "_self", "T_Selcoltype_" & ID, "news"))
        Assert.Contains("newslist.aspx?ComID=" & OwnerID.Value & """ target=""_self"">" & Name & "x<", Front(""))
        Deleted("ComMenu.aspx?Act=del&T_ID=" & ID)
        Gone("", Name)
    End Sub

    <Fact>
    Public Sub AboutPagesAreWrittenRenamedOrderedAndDeleted()
        Dim Title As String = Browser.Unique("about")
        Assert.Contains("添加成功", Save(Owner, "ComAbout.aspx", "A_Title", Title, "A_Text", "[b]十年老店[/b]"))
        Dim ID As String = Regex.Match(Owner.GetPage("UserCenter/ComAboutList.aspx"), "A_Title_(\d+)"" value=""" & Title).Groups(1).Value
        ' Only the text is given, so the title keeps the value already in the edit form.
        Assert.Contains("修改成功", Save(Owner, "ComAbout.aspx?ID=" & ID, "A_Text", "二十年老店"))
        ' Renaming and reordering happen on the list page, with fields suffixed by the id.
        Assert.Contains("修改成功", Owner.Post("UserCenter/ComAboutList.aspx?Act=edit", "A_ID", ID, "A_Title_" & ID, Title & "x", "A_OrderID_" & ID, "3"))
        Assert.Contains("二十年老店", Front("About.aspx", "&ID=" & ID))
        Assert.Contains(Title & "x", Front("About.aspx"))
        Deleted("ComAboutList.aspx?Act=del&A_ID=" & ID)
        ' The renamed title still contains Title, so this one check covers both names.
        Assert.DoesNotContain(Title, Owner.GetPage("UserCenter/ComAboutList.aspx"))
    End Sub

    <Fact>
    Public Sub BannerAdsAreAddedEditedAndDeleted()
        Dim T1 As String = Browser.Unique("ad"), T2 As String = Browser.Unique("ad")
        For Each T As String In {T1, T2}
            Assert.Contains("添加成功", Save(Owner, "ComAd.aspx", "A_Title", T, "A_Url", "http://ad.example.com/", "A_Pic", "^"))
        Next
        Dim Html As String = Owner.GetPage("UserCenter/ComAdList.aspx")
        Dim ID1 As String = IdOf(Html, T1), ID2 As String = IdOf(Html, T2)
        Assert.Contains("修改成功", Save(Owner, "ComAd.aspx?id=" & ID1, "A_Title", T1 & "x"))
        Assert.Contains(T1 & "x", Owner.GetPage("UserCenter/ComAdList.aspx"))
        ' Both ids are sent as repeated ID parameters in a single delete.
        Deleted("ComAdList.aspx?act=del&ID=" & ID1 & "&ID=" & ID2)
        ' Only T2 is checked, and its absence shows the delete went past the first id.
        Assert.DoesNotContain(T2, Owner.GetPage("UserCenter/ComAdList.aspx"))
    End Sub

    <Fact>
    Public Sub BackgroundPictureIsSaved()
        Assert.Contains("修改成功", Save(Owner, "ComBackgroundPic.aspx", "headpic", "^"))
        ' The shop front's body must take the uploaded PNG as its background.
        Assert.Matches("<body style=""background:url\('/UpFile/[\w/-]+\.png'\)", Front(""))
    End Sub

    <Fact>
    Public Sub CouponsAreAddedEditedListedAndDeleted()
        Dim Title As String = Browser.Unique("coupon")
        ' A coupon needs both a preview picture and a picture, so each is uploaded through ^.
        Assert.Contains("添加成功", Save(Owner, "ComCoupons.aspx", "C_Title", Title, "C_Text", "满100减10", "C_StopDate", "2030-12-31", "C_PreviewPic", "^", "C_Pic", "^"))
        Dim ID As String = IdOf(Owner.GetPage("UserCenter/ComCouponsList.aspx"), Title)
        ' Only the stop date changes, and the owner's list must show the new date.
        Assert.Contains("修改成功", Save(Owner, "ComCoupons.aspx?id=" & ID, "C_StopDate", "2031-06-30"))
        Assert.Contains("2031-06-30", Owner.GetPage("UserCenter/ComCouponsList.aspx"))
        Assert.Contains(Title, Front("CouponsList.aspx"))
        Deleted("ComCouponsList.aspx?act=del&ID=" & ID)
        Gone("CouponsList.aspx", Title)
    End Sub

    <Fact>
    Public Sub OwnDomainIsBoundForTheFeeAndNotTwice()
        Dim B As New Browser
        NewMember(B)
        NewShop(B)
        Dim Domain As String = Browser.Unique("shop") & ".example.com"
        ' The domain is bound by shop B first. The shared Owner then tries the same domain below
        ' and must be refused.
        Assert.Contains("修改成功", Save(B, "ComDomain.aspx", "ComDomain", Domain))
        Assert.Contains("当前域名：" & Domain, B.GetPage("UserCenter/ComDomain.aspx"))
        Assert.Contains("域名绑定收费", B.GetPage("UserCenter/UserPointsdetails.aspx?T=1"))
        Assert.Contains("域名已被占用", Save(Owner, "ComDomain.aspx", "ComDomain", Domain))
    End Sub

    <Fact>
    Public Sub VisitorsMessagesAreReadRepliedAndDeleted()
        Dim Text As String = Browser.Unique("msg")
        Dim V As New Browser
        ' The visitor opens the message page before posting to it.
        V.GetPage("Company/Message.aspx?ComID=" & OwnerID.Value)
        V.Post("Company/Message.aspx?ComID=" & OwnerID.Value & "&act=save", "Message", Text, "Contact", "13800138000", "Proof", ReadCaptcha(V))
        Dim Html As String = Owner.GetPage("UserCenter/ComMessage.aspx")
        ' The message id is the checkbox value just before the contact number, followed by the
        ' text.
        Dim ID As String = Regex.Match(Html, "value=""(\d+)"" /> 13800138000[^<]*<br />\s*" & Text).Groups(1).Value
        ' The reply goes through the server form, with M_ID naming the message and Button1 as the
        ' reply button.
        Html = Owner.Submit("UserCenter/ComMessage.aspx", Html, "ctl00$ContentPlaceHolder1$M_ID", ID, "ctl00$ContentPlaceHolder1$M_Reply", "欢迎光临" & Text, "ctl00$ContentPlaceHolder1$Button1", "回复")
        Assert.Contains("回复：欢迎光临" & Text, Html)
        Assert.Contains("欢迎光临" & Text, Front("Message.aspx"))
        Deleted("ComMessage.aspx?act=del&ID=" & ID)
        Assert.DoesNotContain(Text, Owner.GetPage("UserCenter/ComMessage.aspx"))
    End Sub

    <Fact>
    Public Sub NewsIsFiledInCategoriesSearchedEditedAndDeleted()
        ' Two categories, so that the list filtered by C1 can be shown to leave out news filed in
        ' C2.
        Dim C1 As String = NewCategory("ComNewsCategory.aspx", Browser.Unique("nc")), C2 As String = NewCategory("ComNewsCategory.aspx", Browser.Unique("nc"))
        Dim T1 As String = Browser.Unique("news"), T2 As String = Browser.Unique("news")
        Assert.Contains("添加成功", Save(Owner, "ComNews.aspx", "N_Title", T1, "N_ComCategoryID", C1, "N_Text", "开业大吉", "N_PreviewPic", "^"))
        Assert.Contains("添加成功", Save(Owner, "ComNews.aspx", "N_Title", T2, "N_ComCategoryID", C2, "N_Text", "新品上架"))
        Dim Html As String = Owner.GetPage("UserCenter/ComNewsList.aspx?TID=" & C1)
        Assert.Contains(T1, Html)
        Assert.DoesNotContain(T2, Html)
        ' T2 is reached through the key search instead of its category.
        Assert.Contains(T2, Owner.GetPage("UserCenter/ComNewsList.aspx?key=" & T2))
        Dim ID As String = IdOf(Html, T1)
        Assert.Contains("修改成功", Save(Owner, "ComNews.aspx?id=" & ID, "N_Title", T1 & "x"))
        Assert.Contains(T1 & "x", Front("NewsList.aspx"))
        ' The news delete takes the item's id in a parameter named tid.
        Deleted("ComNewsList.aspx?act=del&tid=" & ID)
        ' C2 still holds T2 when it is deleted, and the next check expects T2 gone from the front
        ' along with T1.
        Deleted("ComNewsCategory.aspx?Act=del&T_ID=" & C2)
        Gone("NewsList.aspx", T1, T2)
    End Sub

    <Fact>
    Public Sub OnlineContactsAreAddedEditedAndDeleted()
        Dim Name As String = Browser.Unique("kf")
        ' A contact of type 0 is added and then edited to a new account number.
        Owner.Post("UserCenter/ComOnline.aspx?Act=add", "O_Name", Name, "O_Uin", "12345678", "O_Type", "0")
        Dim ID As String = Regex.Match(Owner.GetPage("UserCenter/ComOnline.aspx"), "O_Name_(\d+)"" value=""" & Name).Groups(1).Value
        Assert.Contains("修改成功", Owner.Post("UserCenter/ComOnline.aspx?Act=edit", "O_ID", ID, "O_Name_" & ID, Name, "O_Uin_" & ID, "87654321", "O_Type_" & ID, "0"))
        Assert.Contains("87654321", Front(""))
        Dim Ww As String = Browser.Unique("ww")
        ' A second contact of type 1 must show on the front with its type label, name and account.
        Owner.Post("UserCenter/ComOnline.aspx?Act=add", "O_Name", Ww, "O_Uin", "shop_ww", "O_Type", "1")
        Assert.Contains("阿里旺旺：" & Ww & " shop_ww", Front(""))
        Deleted("ComOnline.aspx?Act=del&O_ID=" & ID)
        Assert.DoesNotContain(Name, Owner.GetPage("UserCenter/ComOnline.aspx"))
    End Sub

    <Fact>
    Public Sub PhotosAreFiledInAlbumsEditedAndDeleted()
        ' Both photos are filed in one new album.
        Dim Album As String = NewCategory("ComPhotosCategory.aspx", Browser.Unique("album"))
        Dim T1 As String = Browser.Unique("ph"), T2 As String = Browser.Unique("ph")
        For Each T As String In {T1, T2}
            Assert.Contains("添加成功", Save(Owner, "ComPhotos.aspx", "P_Title", T, "P_ComCategoryID", Album, "P_Text", "店面", "P_Pic", "^"))
        Next
        Dim Html As String = Owner.GetPage("UserCenter/ComPhotosList.aspx?TID=" & Album)
        Assert.Contains(T2, Html)
        Assert.Contains("修改成功", Save(Owner, "ComPhotos.aspx?id=" & IdOf(Html, T1), "P_Title", T1 & "x"))
        Assert.Contains(T1 & "x", Front("PhotosList.aspx"))
        ' Deleting the album must take its photos with it. T2, never edited, must be gone from the
        ' owner's full list.
        Deleted("ComPhotosCategory.aspx?Act=del&T_ID=" & Album)
        Assert.DoesNotContain(T2, Owner.GetPage("UserCenter/ComPhotosList.aspx"))
    End Sub

    <Fact>
    Public Sub ProductsAreFiledEditedSearchedAndDeleted()
        Dim Cat As String = NewCategory("ComProductCategory.aspx", Browser.Unique("pc"))
        Dim N1 As String = Browser.Unique("prod"), N2 As String = Browser.Unique("prod")
        ' P_CategoryID is the site category, and P_ComCategoryID files the product in the shop
        ' category.
        Assert.Contains("添加成功", Save(Owner, "ComProduct.aspx", "P_Name", N1, "P_CategoryID", "1", "P_ComCategoryID", Cat, "P_Price", "99.5", "P_Text", "[b]新品[/b]", "P_PreviewPic", "^"))
        ' N2 has no shop category, so the list filtered by Cat must leave it out.
        Assert.Contains("添加成功", Save(Owner, "ComProduct.aspx", "P_Name", N2, "P_CategoryID", "1", "P_Price", "10", "P_Type", "1", "P_Text", "二手"))
        Dim Html As String = Owner.GetPage("UserCenter/ComProductList.aspx?CTID=" & Cat)
        Assert.Contains(N1, Html)
        Assert.DoesNotContain(N2, Html)
        Assert.Contains("修改成功", Save(Owner, "ComProduct.aspx?id=" & IdOf(Html, N1), "P_Price", "88"))
        ' The price is changed to 88, and the front shows it with two decimals.
        Assert.Contains("88.00", Front("ProductList.aspx"))
        Dim ID2 As String = IdOf(Owner.GetPage("UserCenter/ComProductList.aspx?key=" & N2), N2)
        Deleted("ComProductList.aspx?act=del&id=" & ID2)
        Deleted("ComProductCategory.aspx?Act=del&T_ID=" & Cat)
        Gone("ProductList.aspx", N1, N2)
    End Sub

    <Fact>
    Public Sub OrdersReceivedAreListedAndShown()
        Dim Name As String = Browser.Unique("prod")
        ' Orders are switched on in the shop profile before a product is offered.
        Assert.Contains("修改成功", Owner.Submit("UserCenter/ComEdit.aspx?act=save", Owner.GetPage("UserCenter/ComEdit.aspx"), "comproductorderopen", "1"))
        ' The price is 20, with 8 delivery for the first unit and 2 for each further unit.
        Save(Owner, "ComProduct.aspx", "P_Name", Name, "P_CategoryID", "1", "P_Price", "20", "P_KuaiDi", "8", "P_KuaiDiAdd", "2", "P_Text", "x")
        Dim PID As String = IdOf(Owner.GetPage("UserCenter/ComProductList.aspx?key=" & Name), Name)
        Dim Buyer As New Browser
        Dim BuyerName As String = NewMember(Buyer)
        ' The buyer orders 3 units by express delivery.
        Assert.Contains("预订成功", Buyer.Post("Company/ProductOrder.aspx?ID=" & PID & "&act=save", "quantity", "3", "LogisticsType", "快递", "realname", "张三",
                                           "tel", "010-87654321", "mobile", "13800138000", "add", "北京市朝阳区", "zip", "100000", "text", "尽快发货"))
        Dim Html As String = Owner.GetPage("UserCenter/ComProductOrder.aspx")
        ' The owner's order row gives the order id, then the product, the quantity 3 and the
        ' buyer's name.
        Dim OID As String = Regex.Match(Html, "<td>(\d+)</td><td>" & Name & "</td><td>3</td><td>" & BuyerName).Groups(1).Value
        ' CInt throws on an empty id, so a missing order row stops the test here.
        Html = Owner.GetPage("UserCenter/ComViewProductOrder.aspx?id=" & CInt(OID))
        ' For example, delivery is 8 + 2 × 2 = 12 and the goods cost 3 × 20 = 60, so the total
        ' shown is 72.00.
        Assert.Contains("快递：12元", Html)
        Assert.Contains("72.00", Html)
        Assert.Contains("北京市朝阳区", Html)
    End Sub

    ' A storefront template the admin offers at Price, made once and found again on later runs.
    Private Shared Function OfferedTemplate(ByVal Name As String, ByVal Price As String) As String
        ' Up to two rounds. Pages 1 to 10 of the owner's template list are searched for Name. If
        ' it is missing, the admin adds it and the search runs once more. A template listed beyond
        ' page 10 is not found.
        For Tries As Integer = 1 To 2
            For Page As Integer = 1 To 10
                ' Singleline lets .*? cross lines to the first buy link after the name cell.
                Dim m As Match = Regex.Match(Owner.GetPage("UserCenter/ComSelectTemplate.aspx?page=" & Page), Name & "</td>.*?Act=buy&amp;ID=(\d+)", RegexOptions.Singleline)
                If m.Success Then Return m.Groups(1).Value
            Next
            Dim A As Browser = Admin()
            A.Submit("Admin/Admin_AddComTemplate.aspx", A.GetPage("Admin/Admin_AddComTemplate.aspx"), "C_Name", Name, "C_Folder", "Default", "C_Money", Price, "C_Text", Name & "简介", "Button1", "保存")
        Next
        Throw New Exception("template " & Name & " not offered")
    End Function

    <Fact>
    Public Sub StorefrontTemplateIsBoughtRenewedAndIntroduced()
        Dim ID As String = OfferedTemplate("ShopCentreTpl", "5")
        Assert.Contains("ShopCentreTpl简介", Owner.GetPage("UserCenter/ComTemplateIntroduction.aspx?ID=" & ID))
        Dim B As New Browser
        NewMember(B)
        NewShop(B)
        ' A new shop B buys the template, so its expiry starts from today.
        Assert.Contains("更换成功", B.GetPage("UserCenter/ComSelectTemplate.aspx?Act=buy&ID=" & ID))
        Dim Html As String = B.GetPage("UserCenter/ComSelectTemplate.aspx")
        Assert.Contains("当前模板：ShopCentreTpl　到期：" & Today.AddYears(1).ToString("yyyy-MM-dd"), Html)
        B.GetPage("UserCenter/ComSelectTemplate.aspx?Act=buy&ID=" & ID)
        ' A second purchase extends the expiry by a further year, to two years from today.
        Assert.Contains("到期：" & Today.AddYears(2).ToString("yyyy-MM-dd"), B.GetPage("UserCenter/ComSelectTemplate.aspx"))
        Assert.Contains("模板收费", B.GetPage("UserCenter/UserPointsdetails.aspx?T=1"))
        ' A second template priced at 99999 must be refused for B with the parameter-error text.
        Assert.Contains("参数错误", B.GetPage("UserCenter/ComSelectTemplate.aspx?Act=buy&ID=" & OfferedTemplate("ShopCentreDear", "99999")))
    End Sub

    <Fact>
    Public Sub GuestIsSentToLogin()
        ' A guest is sent to login, with the page to return to given in Page.
        Assert.Contains("login.aspx?Page=UserCenter/ComEdit.aspx", New Browser().GetPage("UserCenter/ComEdit.aspx"))
        Assert.Contains("login.aspx?Page=UserCenter/", New Browser().GetPage("UserCenter/ComProductOrder.aspx"))
    End Sub

    <Fact>
    Public Sub MemberWithoutShopIsSentToComEdit()
        Dim B As New Browser
        NewMember(B)
        For Each P As String In {"ComNews.aspx", "ComMenu.aspx", "ComSelectTemplate.aspx"}
            ' A member with no shop gets an alert and is redirected to ComEdit.aspx from each of
            ' these pages.
            Assert.Contains("请先开通商铺！');location='ComEdit.aspx'", B.GetPage("UserCenter/" & P))
        Next
    End Sub

    <Fact>
    Public Sub ShopNeedsANameAndARegion()
        Dim B As New Browser
        NewMember(B)
        Dim Html As String = B.GetPage("UserCenter/ComEdit.aspx")
        ' The same form is submitted twice: an empty name gives the name prompt, and region 0
        ' gives the region prompt.
        Assert.Contains("请填写商铺名称", B.Submit("UserCenter/ComEdit.aspx?act=save", Html, "ComName", "", "comcityid", "1", "comindustryid", "1", "ComText", "x"))
        Assert.Contains("请选择所在地区", B.Submit("UserCenter/ComEdit.aspx?act=save", Html, "ComName", "n", "comcityid", "0", "comindustryid", "1", "ComText", "x"))
    End Sub

    <Fact>
    Public Sub ItemsNeedTheirCategoryTitleAndDate()
        Assert.Contains("请选择新闻分类", Save(Owner, "ComNews.aspx", "N_Title", "t", "N_ComCategoryID", "0", "N_Text", "x"))
        Assert.Contains("请选择产品分类", Save(Owner, "ComProduct.aspx", "P_Name", "p", "P_CategoryID", "0", "P_Text", "x"))
        Assert.Contains("请填写广告标题", Save(Owner, "ComAd.aspx", "A_Title", "", "A_Url", "http://x.cn/"))
        ' A stop date that is not a date must be refused.
        Assert.Contains("请选择有效期", Save(Owner, "ComCoupons.aspx", "C_Title", "c", "C_Text", "x", "C_StopDate", "soon", "C_PreviewPic", "^", "C_Pic", "^"))
        ' The album is real but no P_Pic is given, so the photo must be refused for having no
        ' picture.
        Assert.Contains("请上传图片", Save(Owner, "ComPhotos.aspx", "P_Title", "p", "P_ComCategoryID", NewCategory("ComPhotosCategory.aspx", Browser.Unique("album")), "P_Text", "x"))
    End Sub

    <Fact>
    Public Sub AnotherShopsItemsAreRefused()
        Dim Name As String = Browser.Unique("prod")
        Save(Owner, "ComProduct.aspx", "P_Name", Name, "P_CategoryID", "1", "P_Price", "1", "P_Text", "x")
        Dim PID As String = IdOf(Owner.GetPage("UserCenter/ComProductList.aspx?key=" & Name), Name)
        Dim Cat As String = NewCategory("ComNewsCategory.aspx", Browser.Unique("nc"))
        Dim B As New Browser
        NewMember(B)
        NewShop(B)
        ' Shop B edits Owner's product by its id and is refused. The last check shows the product
        ' still listed for the owner.
        Assert.Contains("非法提交", Save(B, "ComProduct.aspx?id=" & PID, "P_Name", "mine", "P_CategoryID", "1", "P_Text", "x"))
        Assert.Contains("非法提交", B.GetPage("UserCenter/ComNewsCategory.aspx?Act=del&T_ID=" & Cat))
        ' Shop B replies to message id 1 through its own message page and must be refused.
        Assert.Contains("非法提交", Save(B, "ComMessage.aspx", "M_ID", "1", "M_Reply", "hi"))
        Assert.Contains(Name, Owner.GetPage("UserCenter/ComProductList.aspx?key=" & Name))
    End Sub
End Class
