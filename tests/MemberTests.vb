Imports System.IO

' The member's own pages in UserCenter/ (issue 11), tried as a member made through registration.
Public Class MemberTests
    ''' <summary>
    ''' Every member-centre page is reached through this folder prefix, including the guest redirect
    ''' checks, which build their expected return address from the same folder name.
    ''' </summary>
    Private Const UC As String = "UserCenter/"

    ' A new member signed in on a new browser.
    Private Shared Function Member(Optional ByRef Name As String = Nothing) As Browser
        ' A new Browser for each member keeps that member's session apart, so a test with two
        ' members (sender and receiver, or owner and stranger) can act as each one separately.
        Dim B As New Browser
        ' NewMember registers the member, activates it through the mailed link and signs it in on
        ' B, so the browser it returns is already signed in; the name comes back through the ByRef
        ' parameter.
        Name = NewMember(B)
        Return B
    End Function

    ' Posts a listing as the public InfoAdd form does and returns its id, read back from the member's list.
    Private Shared Function NewListing(ByVal B As Browser, ByVal Title As String) As String
        ' The success text is checked before the lookup, because a failed post leaves no row to
        ' find and the lookup would quietly return an empty id.
        Assert.Contains("发布成功", B.Post("InfoSave.aspx?TID=1&cid=1", "Title", Title, "Text", "Some text", "StopDate", "30", "RanNum", DateTime.Now.ToString("yyyyMMddHHmmss") & "1234"))
        ' The id is the checkbox value of the row whose link text is Title. Title goes into the
        ' pattern unescaped, so it is matched as a regular expression. When no row matches, the
        ' result is an empty string, not an error.
        Return Regex.Match(B.GetPage(UC & "UserInfo.aspx"), "value=""(\d+)"" /></td><td>\d+</td><td><a[^>]*>" & Title & "<").Groups(1).Value
    End Function

    ' The last code the SMS stand-in took for Tel (.run/sms.log).
    Private Shared Function SmsCode(ByVal Tel As String) As String
        ' Starts from the test binary's folder and climbs to the one holding start.sh, the same
        ' root that ReadMails uses for .run/mail.log.
        Dim Dir As New DirectoryInfo(AppContext.BaseDirectory)
        While Not File.Exists(Path.Combine(Dir.FullName, "start.sh"))
            Dir = Dir.Parent
        End While
        ' The last matching line wins, so after a resend the newest code is returned; the code is
        ' the run of digits at the end of that line. Last throws when no line mentions Tel.
        Return Regex.Match(File.ReadAllLines(Path.Combine(Dir.FullName, ".run", "sms.log")).Last(Function(l) l.Contains(Tel)), "(\d+)$").Groups(1).Value
    End Function

    ' A product of a new shop, added on the shop centre's form; returns its id from the shop's product list.
    Private Shared Function NewProduct(ByVal Name As String) As String
        ' F is the name prefix that ASP.NET gives server controls inside the content placeholder,
        ' so the posted field names match the generated form; posting Button1 names the clicked
        ' button.
        Dim S As Browser = Member(), F As String = "ctl00$ContentPlaceHolder1$"
        ' The seller needs an opened shop before the product form on ComProduct.aspx can be used.
        NewShop(S)
        Assert.Contains("添加成功", S.Submit(UC & "ComProduct.aspx", S.GetPage(UC & "ComProduct.aspx"), F & "Button1", "x", F & "P_Name", Name, F & "P_CategoryID", "1", F & "P_Price", "10", F & "P_Text", "x"))
        ' The list is filtered by key=Name and the first ID checkbox is taken, so Name must not
        ' match other products.
        Return Regex.Match(S.GetPage(UC & "ComProductList.aspx?key=" & Name), "name=""ID"" value=""(\d+)""").Groups(1).Value
    End Function

    Private Shared Function NewMobile() As String
        ' Gives 11 digits: "13" plus a tail in 100000000 to 999999998, since Next excludes its
        ' upper bound; for example, 123456789 gives 13123456789.
        Return "13" & New Random().Next(100000000, 999999999)
    End Function

    <Fact>
    Public Sub DashboardShowsBalanceBadgesAndShopLink()
        Dim Name As String = Nothing
        ' Member(Name) fills Name before GetPage runs, so the balance line can be matched with the
        ' member's own name.
        Dim Html As String = Member(Name).GetPage(UC & "Index.aspx")
        ' 100 coins is the balance of a newly registered member, so nothing may charge this member
        ' before the check.
        Assert.Contains(Name & " 余额：100个金币", Html)
        Assert.Contains("未通过手机认证", Html)
        Assert.Contains("申请开通商铺", Html)
    End Sub

    <Fact>
    Public Sub ProfileEditIsSavedAndRefusesABadEmail()
        Dim B As Browser = Member()
        ' The form is fetched again before each save and given to Submit. The bad email is tried
        ' first, so the valid save that follows starts from stored data.
        Assert.Contains("Email不合法", B.Submit(UC & "UserEdit.aspx?act=save", B.GetPage(UC & "UserEdit.aspx"), "Email", "not-an-address"))
        Assert.Contains("修改成功", B.Submit(UC & "UserEdit.aspx?act=save", B.GetPage(UC & "UserEdit.aspx"), "QQ", "7654321", "Tel", "010-66667777"))
        Dim Html As String = B.GetPage(UC & "UserEdit.aspx")
        ' Reading the edit form again shows the values were stored, not just acknowledged.
        Assert.Contains("value=""7654321""", Html)
        Assert.Contains("value=""010-66667777""", Html)
    End Sub

    <Fact>
    Public Sub PasswordChangeNeedsTheOldPasswordAndTakesTheNewOne()
        Dim Name As String = Nothing
        Dim B As Browser = Member(Name)
        ' The wrong old password must be tried first; after the real change, MemberPass no longer
        ' works.
        Assert.Contains("当前密码错误", B.Post(UC & "UserEditPass.aspx?act=ok", "UserPass", "wrong-one", "NUserPass", "newpass99"))
        Assert.Contains("修改成功", B.Post(UC & "UserEditPass.aspx?act=ok", "UserPass", MemberPass, "NUserPass", "newpass99"))
        ' A browser with no session proves the new password signs in on its own, apart from B's
        ' existing login.
        Dim B2 As New Browser
        SignIn(B2, Name, "newpass99")
        Assert.Contains(Name & " 余额", B2.GetPage(UC & "Index.aspx"))
    End Sub

    <Fact>
    Public Sub EmailVerificationLinkVerifiesAndPays()
        Dim B As Browser = Member()
        ' A fresh address, different from the registration one, so ActivationLink picks the
        ' verification mail and not the registration mail.
        Dim Email As String = Browser.Unique("v") & "@example.com"
        Assert.Contains("邮件已发送", B.Post(UC & "UserAuthEmail.aspx?act=ok", "Email", Email))
        Assert.Contains("认证成功", B.GetPage(ActivationLink(Email)))
        Assert.Contains("已通过邮箱认证", B.GetPage(UC & "Index.aspx"))
        Assert.Contains("邮箱认证奖励", B.GetPage(UC & "UserPointsdetails.aspx"))
    End Sub

    <Fact>
    Public Sub MobileVerificationBySmsCode()
        Dim B As Browser = Member()
        Dim Tel As String = NewMobile()
        Assert.Contains("短信已发送", B.Post(UC & "UserAuthMobile.aspx?act=send", "tel", Tel))
        Assert.Contains("验证码错误", B.Post(UC & "UserAuthMobile.aspx?act=auth", "proot", "x"))
        ' SmsCode runs after the send, so the log already holds the code for Tel; "x" was refused
        ' just before.
        Assert.Contains("手机认证通过", B.Post(UC & "UserAuthMobile.aspx?act=auth", "proot", SmsCode(Tel)))
        Dim Html As String = B.GetPage(UC & "UserAuthMobile.aspx")
        Assert.Contains(Tel, Html)
        Assert.Contains("已认证", Html)
    End Sub

    <Fact>
    Public Sub RealNameWithIdPictureGoesToReview()
        Dim B As Browser = Member()
        ' The upload number is taken from the page's own upload link, so the picture goes where
        ' the form expects it.
        Dim RanNum As String = Regex.Match(B.GetPage(UC & "UserAuthRealName.aspx"), "upload\.aspx\?r=(\d+)").Groups(1).Value
        ' The four bytes are only the JPEG start and end markers; the 'msg' value of the reply is
        ' used as the IDPic path.
        Dim Pic As String = Regex.Match(B.Upload("upload.aspx?r=" & RanNum, "upload", "id.jpg", New Byte() {255, 216, 255, 217}), "'msg':'([^']+)'").Groups(1).Value
        ' The same picture is posted twice: with the Latin-letter name the page answers with the
        ' real-name prompt, and with the Chinese name it accepts.
        Assert.Contains("请填写您的真实姓名", B.Post(UC & "UserAuthRealName.aspx?act=save", "RealName", "Li Lei", "IDPic", Pic))
        Assert.Contains("提交成功", B.Post(UC & "UserAuthRealName.aspx?act=save", "RealName", "李雷", "IDPic", Pic))
        Assert.Contains("等待审核", B.GetPage(UC & "UserAuthRealName.aspx"))
    End Sub

    <Fact>
    Public Sub ListingsAreListedRefreshedAndDeleted()
        Dim B As Browser = Member()
        Dim A As String = NewListing(B, Browser.Unique("ListA")), C As String = NewListing(B, Browser.Unique("ListC"))
        Assert.Contains("重发成功", B.GetPage(UC & "UserInfo.aspx?t=0&TID=0&ID=" & A & "&act=update"))
        ' ID appears twice in the query, so both listings are deleted in one request.
        Assert.Contains("删除成功", B.GetPage(UC & "UserInfo.aspx?t=0&TID=0&ID=" & A & "&ID=" & C & "&act=del"))
        Dim Html As String = B.GetPage(UC & "UserInfo.aspx")
        Assert.DoesNotContain("value=""" & A & """", Html)
        Assert.DoesNotContain("value=""" & C & """", Html)
    End Sub

    <Fact>
    Public Sub ListingEditIsSavedForItsOwnerOnly()
        Dim B As Browser = Member()
        Dim ID As String = NewListing(B, Browser.Unique("Edit"))
        ' A second, unrelated member must be refused for this ID before the owner's own edit is
        ' tried.
        Assert.Contains("参数错误", Member().Post(UC & "UserInfoEdit.aspx?ID=" & ID & "&act=save", "Title", "taken"))
        Dim Title As String = Browser.Unique("Edited")
        Assert.Contains("修改成功", B.Submit(UC & "UserInfoEdit.aspx?ID=" & ID & "&act=save", B.GetPage(UC & "UserInfoEdit.aspx?ID=" & ID), "Title", Title, "Text", "New text"))
        Assert.Contains(">" & Title & "<", B.GetPage(UC & "UserInfo.aspx"))
    End Sub

    <Fact>
    Public Sub PaidTitleColourIsChargedAndShown()
        Dim B As Browser = Member()
        Dim ID As String = NewListing(B, Browser.Unique("Paid"))
        ' A bid of 100 for 100 days is more than the balance, so it is refused; the colour alone
        ' is then charged.
        Assert.Contains("不足请先充值", B.Post(UC & "UserInfoCharges.aspx?ID=" & ID & "&act=save", "Bidding", "100", "BiddingStopDate", "100"))
        Assert.Contains("name=""Color""", B.Post(UC & "UserInfoCharges.aspx?ID=" & ID & "&act=save", "Color", "1"))
        Dim Spent As String = B.GetPage(UC & "UserPointsdetails.aspx?T=1")
        Assert.Contains("信息标题上色收费,信息编号" & ID, Spent)
        ' T=1 lists only spending, so the registration gift must not show among the charges.
        Assert.DoesNotContain("注册赠送", Spent)
    End Sub

    <Fact>
    Public Sub FavouritesAreListedAndDeleted()
        Dim Title As String = Browser.Unique("Fav")
        Dim ID As String = NewListing(Member(), Title)
        Dim B As Browser = Member()
        ' The favourite is added by a member who is not the listing's owner, through the Ajax
        ' page.
        B.GetPage("Ajax/InfoFavorites.aspx?ID=" & ID)
        ' The delete link is taken from the favourites row and checked before it is followed.
        Dim Del As Match = Regex.Match(B.GetPage(UC & "UserFavorites.aspx"), "href=""(UserFavorites\.aspx\?id=\d+&act=del)""[^>]*>删除</a></td></tr>")
        Assert.True(Del.Success)
        B.GetPage(UC & Del.Groups(1).Value)
        Assert.DoesNotContain(Title, B.GetPage(UC & "UserFavorites.aspx"))
    End Sub

    <Fact>
    Public Sub PrivateMessagesAreSentReadAndDeleted()
        Dim SenderName As String = Nothing, ReceiverName As String = Nothing
        Dim S As Browser = Member(SenderName), R As Browser = Member(ReceiverName)
        Dim Title As String = Browser.Unique("Hello")
        ' An unknown receiver and the sender's own name must both be refused before the real send.
        Assert.Contains("用户不存在", S.Post(UC & "UserMessageSend.aspx?act=save", "UserName", Browser.Unique("nobody"), "Title", Title, "Text", "Hi"))
        Assert.Contains("不能给自己发送", S.Post(UC & "UserMessageSend.aspx?act=save", "UserName", SenderName, "Title", Title, "Text", "Hi"))
        Assert.Contains("发送成功", S.Post(UC & "UserMessageSend.aspx?act=save", "UserName", ReceiverName, "Title", Title, "Text", "你好，朋友"))
        Assert.Contains(Title, S.GetPage(UC & "UserMessageOutBox.aspx"))
        ' The row must show the title, the sender and a bold unread mark; its id is then used to
        ' open and to delete the message.
        Dim Row As Match = Regex.Match(R.GetPage(UC & "UserMessageInBox.aspx"), "id=(\d+)"">" & Title & "</a></td><td>" & SenderName & "</td><td>[^<]*</td><td><b>未读")
        Assert.True(Row.Success)
        Assert.Contains("你好，朋友", R.GetPage(UC & "UserMessageShow.aspx?id=" & Row.Groups(1).Value))
        ' Opening the message on UserMessageShow.aspx is what turns the mark to read.
        Assert.Contains("已读", R.GetPage(UC & "UserMessageInBox.aspx"))
        R.GetPage(UC & "UserMessageInBox.aspx?id=" & Row.Groups(1).Value & "&act=del")
        Assert.DoesNotContain(Title, R.GetPage(UC & "UserMessageInBox.aspx"))
    End Sub

    <Fact>
    Public Sub CommentsAreListedAndDeleted()
        Dim B As Browser = Member()
        Dim Title As String = Browser.Unique("Talk"), Text As String = Browser.Unique("Nice")
        Dim ID As String = NewListing(B, Title)
        ' ReadCaptcha fetches the captcha through B, so the code it reads belongs to B's session
        ' when the comment is posted.
        Assert.Contains("提交成功", B.Post("CommentsSave.aspx?T=0&ID=" & ID, "Text", Text, "Proof", ReadCaptcha(B)))
        Dim Del As Match = Regex.Match(B.GetPage(UC & "UserComments.aspx"), ">" & Title & "</a></td><td>" & Text & "</td><td>[^<]*</td><td><a href=""(UserComments\.aspx\?t=0&id=\d+&act=del)""")
        Assert.True(Del.Success)
        B.GetPage(UC & Del.Groups(1).Value)
        Assert.DoesNotContain(Text, B.GetPage(UC & "UserComments.aspx"))
    End Sub

    <Fact>
    Public Sub ProductOrdersAreListedAndShown()
        ' NewProduct signs in its own seller, so the buyer B is a different member.
        Dim Product As String = Browser.Unique("Lamp"), PID As String = NewProduct(Product)
        Dim B As Browser = Member()
        Assert.Contains("订单提交成功", B.Post("Ajax/ProductOrderSave.aspx?ID=" & PID, "quantity", "2", "realname", "Wang", "tel", "010-12345678", "mobile", "13800000000",
                                          "add", "Road 5", "text", "", "Proof", ReadCaptcha(B)))
        ' The order id is taken from the row showing the product with quantity 2.
        Dim OID As String = Regex.Match(B.GetPage(UC & "UserProductOrder.aspx"), "<td>(\d+)</td><td>" & Product & "</td><td>2</td>").Groups(1).Value
        Dim Html As String = B.GetPage(UC & "UserViewProductOrder.aspx?id=" & OID)
        Assert.Contains(Product, Html)
        Assert.Contains("Road 5", Html)
        Assert.Contains("卖家承担运费", Html)
        ' A different member opening the same order id must be refused.
        Assert.Contains("参数错误", Member().GetPage(UC & "UserViewProductOrder.aspx?id=" & OID))
    End Sub

    <Fact>
    Public Sub TopUpMakesAnUnpaidOrderWithTheGatewayLinkOrForm()
        Dim B As Browser = Member()
        ' T=1 answers with a payment gateway link and T=2 with a signed form; amounts below 10 are
        ' refused first.
        Assert.Contains("不能少于10元", B.Post(UC & "UserRecharge.aspx?T=1", "Money", "5"))
        Dim Html As String = B.Post(UC & "UserRecharge.aspx?T=1", "Money", "50")
        Assert.Contains("alipay.com/gateway.do?", Html)
        Assert.Contains("total_fee=50", Html)
        Html = B.Post(UC & "UserRecharge.aspx?T=2", "Money", "20")
        Assert.Contains("name=""c_orderamount"" value=""20""", Html)
        Assert.Contains("c_signstr", Html)
        ' Asking for a top-up alone must not add a 50.00 row to the recharge list.
        Assert.DoesNotContain("<td>50.00</td>", B.GetPage(UC & "UserRechargeList.aspx"))
    End Sub

    <Fact>
    Public Sub GatewayReturnPagesRefuseUnverifiedPayments()
        Dim B As Browser = Member()
        ' Each return page is called once bare and once with made-up parameters and sign=x; both
        ' calls must be refused.
        Assert.Contains("无返回参数", B.GetPage(UC & "UserAlipayNotify.aspx"))
        Assert.Contains("验证失败", B.GetPage(UC & "UserAlipayNotify.aspx?out_trade_no=1&trade_status=TRADE_SUCCESS&notify_id=1&sign=x"))
        Assert.Contains("支付信息有误", B.GetPage(UC & "UserCncardNotify.aspx"))
        Assert.Contains("签名验证失败", B.GetPage(UC & "UserCncardNotify.aspx?c_mid=1&c_order=1&c_orderamount=50&c_ymd=20260101&c_transnum=1&c_succmark=Y&c_moneytype=0&c_signstr=x"))
    End Sub

    <Fact>
    Public Sub GuestIsSentToTheLoginPageWithTheReturnAddress()
        ' A new browser has no session, so every page listed below must send it to login.
        Dim B As New Browser
        For Each Page As String In {"Index", "UserEdit", "UserEditPass", "UserAuthEmail", "UserAuthMobile", "UserAuthRealName", "UserInfo", "UserInfoEdit", "UserInfoCharges",
                                    "UserComments", "UserFavorites", "UserMessageInBox", "UserMessageOutBox", "UserMessageSend", "UserMessageShow",
                                    "UserPointsdetails", "UserRecharge", "UserRechargeList", "UserProductOrder", "UserViewProductOrder"}
            ' The page name after the folder is optional in the pattern, so a redirect to just
            ' "UserCenter/" also passes, in any letter case.
            Assert.Matches("(?i)location='/login\.aspx\?Page=UserCenter/(" & Page & "\.aspx)?", B.GetPage(UC & Page & ".aspx"))
        Next
    End Sub

    ' login.aspx lower-cases the return address; the host finds the folder and its default page in any case.
    <Fact>
    Public Sub SignInReturnsToTheMemberCentreInLowerCase()
        Dim Name As String = Nothing
        ' The member is registered on its own browser only to get a working name; signing in is
        ' then done on B.
        Member(Name)
        Dim B As New Browser
        B.GetPage("login.aspx?Page=UserCenter/")
        ' The return address is read from the script's location in the login reply, set by the
        ' earlier Page=UserCenter/ visit.
        Dim Target As String = Regex.Match(B.Post("login.aspx?act=login", "UserName", Name, "UserPass", MemberPass), "location='([^']+)'").Groups(1).Value
        Assert.Equal("usercenter/", Target)
        ' Following the lower-case address must still reach the signed-in dashboard.
        Assert.Contains(Name & " 余额", B.GetPage(Target))
    End Sub
End Class
