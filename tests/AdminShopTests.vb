' Site admin, shops: the shop list, editing, the recycle bin and a shop's items (issue 9).
Public Class AdminShopTests
    ' Opens a shop for a new member (signed in on M) and gives its ID; Name gets the shop's name.
    Private Shared Function Shop(Optional ByRef M As Browser = Nothing, Optional ByRef Name As String = "") As Integer
        ' M and Name are ByRef, so a caller that passes a variable gets the signed-in owner's
        ' browser and the shop name back. Calling Shop() with no arguments discards both. The
        ' member has to exist before NewShop runs, and the member's ID is what the tests use as
        ' the shop's ComID.
        M = New Browser
        NewMember(M)
        Name = NewShop(M)
        Return MemberID(M)
    End Function

    ' The check box of a shop's row on the shop list or in the recycle bin.
    Private Shared Function Row(ByVal ID As Integer) As String
        ' The closing quote stops a false match on a longer ID. For example, Row(42) gives
        ' name="ID" value="42", which does not match value="421".
        Return "name=""ID"" value=""" & ID & """"
    End Function

    ' The full name of a server control's field (inside a master page it carries the container's prefix).
    Private Shared Function Field(ByVal Html As String, ByVal ID As String) As String
        ' The optional group accepts a container prefix ending in $. For example,
        ' name="ctl00$Main$Button1" yields ctl00$Main$Button1, the text between the first two
        ' quotes. If no control matches, Value is empty, Split returns a single element and the
        ' (1) index throws.
        Return Regex.Match(Html, "name=""([^""]*\$)?" & ID & """").Value.Split(""""c)(1)
    End Function

    ' The first group of every match of Pattern in Html.
    Private Shared Function Found(ByVal Html As String, ByVal Pattern As String) As String()
        ' An empty array comes back when nothing matches. Pattern must have a first capture group,
        ' or every entry is empty.
        Return Regex.Matches(Html, Pattern).Select(Function(m) m.Groups(1).Value).ToArray
    End Function

    ' Fills a form page (fields by control ID; "{pic}" uploads a picture for the page's item) and presses its Button1.
    Private Shared Function Fill(ByVal B As Browser, ByVal Url As String, ByVal ParamArray F() As String) As String
        ' The RanNum hidden value is read from this same page, so any picture uploaded below is
        ' filed under the form being posted. It is empty when the page has no such field.
        Dim Html As String = B.GetPage(Url), R As String = Regex.Match(Html, "RanNum""[^>]*value=""(\d+)""").Groups(1).Value
        ' The Button1 pair goes first with its caption, so the post reads as a press of that
        ' button.
        Dim Pairs As New List(Of String) From {Field(Html, "Button1"), "保存"}
        ' F is read as control ID and value pairs. An odd trailing element is skipped: five
        ' elements give i = 0 and 2 only.
        For i As Integer = 0 To F.Length - 2 Step 2
            Pairs.Add(Field(Html, F(i)))
            ' Each "{pic}" value makes its own upload of a few GIF header bytes under R with t=0.
            ' The UpFile path cut from the reply becomes the field's value, so two picture fields
            ' get two different files.
            Pairs.Add(If(F(i + 1) = "{pic}", Regex.Match(B.Upload("upload.aspx?r=" & R & "&t=0", "upload", "a.gif", Browser.Gb.GetBytes("GIF89a")), "UpFile/[^']+").Value, F(i + 1)))
        Next
        ' The page is fetched in the same call as the post, so the field names and RanNum match
        ' the form being submitted.
        Return B.Submit(Url, Html, Pairs.ToArray)
    End Function

    ' Posts each row to an admin list page's add form (its own form posts to Page&Act=add) and gives the page after.
    Private Shared Function AddRows(ByVal A As Browser, ByVal Page As String, ByVal ParamArray Rows As String()()) As String
        ' The list page is opened once before the rows are posted.
        A.GetPage(Page)
        For Each R As String() In Rows
            ' Each row is a flat name/value array such as {"T_Name", "Cat1", "T_OrderID", "0"}.
            A.Post(Page & "&Act=add", R)
        Next
        ' The page is read again after the last post, so it shows every row that was accepted.
        Return A.GetPage(Page)
    End Function

    ' A list page whose rows are edited in place: adds Rows (through its add form), refuses the first row's field Bad (name prefix, value) with Refusal, saves Good on it, deletes the second row (back to Page) and gives the page after.
    Private Shared Function RowJob(ByVal A As Browser, ByVal Page As String, ByVal Key As String, ByVal Bad() As String, ByVal Refusal As String, ByVal Good() As String, ByVal ParamArray Rows As String()()) As String
        ' RowJob needs exactly two rows on the page afterwards. A caller may pass more rows when
        ' the add form is expected to refuse one.
        Dim Html As String = AddRows(A, Page, Rows)
        ' IDs come back in page order. Ids(0) gets the field edits and Ids(1) is deleted.
        Dim Ids() As String = Found(Html, "name=""" & Key & """ value=""(\d+)""")
        Assert.Equal(2, Ids.Length)
        ' The field name is built from the prefix and the row ID, for example "O_Name_" and 17
        ' give O_Name_17. The same list HTML is reused for both edits.
        Assert.Contains(Refusal, A.Submit(Page & "&Act=edit", Html, Bad(0) & Ids(0), Bad(1)))
        Assert.Contains("修改成功", A.Submit(Page & "&Act=edit", Html, Good(0) & Ids(0), Good(1)))
        ' Substring(6) drops the leading "Admin/" because the success script redirects relative to
        ' the admin folder. For example, Admin/Admin_ComOnline.aspx?ComID=5 becomes
        ' Admin_ComOnline.aspx?ComID=5.
        Assert.Contains("删除成功!');location='" & Page.Substring(6) & "'", A.GetPage(Page & "&Act=del&" & Key & "=" & Ids(1)))
        Html = A.GetPage(Page)
        ' The page is fetched fresh, so the good value is checked as stored, not as echoed.
        Assert.Contains(Good(1), Html)
        Return Html
    End Function

    ' Adds one of the shop's own categories (T: 0 product, 1 news, 3 photo) through the admin and gives its ID.
    Private Shared Function Category(ByVal A As Browser, ByVal ComID As Integer, ByVal T As Integer) As String
        ' TID=0 adds the category at the top level. Its ID is read from the T_Name_<id> field
        ' whose value is "Cat" & T, for example Cat1 for news. If several categories carry that
        ' name, the first on the page wins.
        Return Regex.Match(AddRows(A, "Admin/Admin_ComCategory.aspx?ComID=" & ComID & "&T=" & T & "&TID=0", {"T_Name", "Cat" & T, "T_OrderID", "0"}), "T_Name_(\d+)"" value=""Cat" & T & """").Groups(1).Value
    End Function

    ' Two items (Alpha, then Beta) made on a member-centre form, F = title field then the other fields; their IDs on the admin list, newest first.
    Private Shared Function Items(ByVal M As Browser, ByVal A As Browser, ByVal Form As String, ByVal List As String, ByVal Edit As String, ByVal ParamArray F() As String) As String()
        ' Alpha is made before Beta, so on a newest-first list Ids(0) is Beta and Ids(1) is Alpha.
        For Each T As String In {"Alpha", "Beta"}
            ' The title pair is put in front of the remaining fields. For example, P_Name gives
            ' {"P_Name", "Alpha", "P_CategoryID", "1", ...}.
            Assert.Contains("添加成功", Fill(M, Form, {F(0), T}.Concat(F.Skip(1)).ToArray))
        Next
        ' Edit is followed by an escaped question mark, so only the edit links' IDs are captured.
        Dim Ids() As String = Found(A.GetPage(List), Edit & "\?ID=(\d+)")
        ' Exactly two links are required, so the shop must start with no items of this kind.
        Assert.Equal(2, Ids.Length)
        Return Ids
    End Function

    ' On the admin edit page of the older item a mistake is refused and a new title (with the recommended flag Tj, if any) saved; the newer is deleted from the list.
    Private Shared Sub EditAndDelete(ByVal A As Browser, ByVal List As String, ByVal Edit As String, ByVal Ids() As String, ByVal Title As String, ByVal Bad As String, ByVal BadValue As String, ByVal Refusal As String, Optional ByVal Tj As String = "")
        ' Ids(1), the older item, is the one edited.
        Dim Url As String = "Admin/" & Edit & "?ID=" & Ids(1)
        ' Only the bad field is sent, so the refusal can only come from that field.
        Assert.Contains(Refusal, Fill(A, Url, Bad, BadValue))
        ' Take keeps two elements when there is no flag and four when there is. For example, Tj
        ' "P_Tj" gives {"P_Name", "Gamma", "P_Tj", "on"}, which ticks the recommended box.
        Assert.Contains("修改成功", Fill(A, Url, {Title, "Gamma", Tj, "on"}.Take(If(Tj = "", 2, 4)).ToArray))
        ' Ids(0), the newer item, is deleted through the list page's own delete link.
        A.GetPage(List & "&act=del&ID=" & Ids(0))
        Dim Html As String = A.GetPage(List)
        Assert.Contains("Gamma", Html)
        ' Beta's absence shows the delete took the newer item, while Gamma shows the edit stuck on
        ' the older one.
        Assert.DoesNotContain("Beta", Html)
    End Sub

    <Fact>
    Public Sub ListFiltersAndEditSavesProfileAndApproval()
        ' The first argument is skipped, so no browser variable is needed here.
        Dim Name As String = "", ID As Integer = Shop(, Name)
        ' List ends with an empty ComMark= so that "1" or "2" can be appended to filter by that
        ' mark. Key=Name narrows the list to this one shop.
        Dim A As Browser = Admin(), Url As String = "Admin/Admin_ComEdit.aspx?ID=" & ID, List As String = "Admin/Admin_ComList.aspx?Key=" & Name & "&ComMark="
        ' A freshly opened shop lists under mark 2 and not under mark 1.
        Assert.Contains(Row(ID), A.GetPage(List & "2"))
        Assert.DoesNotContain(Row(ID), A.GetPage(List & "1"))
        ' One save sets the mark to 1 along with the phone, domain, domain stop date and domain
        ' mark, all posted over the fetched edit form.
        Assert.Contains("修改成功", A.Submit(Url & "&act=save", A.GetPage(Url), "ComMark", "1", "ComTel", "010-87654321", "ComDomain", "shop" & ID & ".example.com", "ComDomainStopDate", "2030-1-1", "ComDomainMark", "1"))
        ' After approval the shop appears under mark 1, and its domain is shown with the approved
        ' text.
        Assert.Contains("shop" & ID & ".example.com 已审核", A.GetPage(List & "1"))
        ' The domain mark filter lists the shop under 2 but not under 3, even though 1 was posted
        ' in the save above.
        Assert.Contains(Row(ID), A.GetPage("Admin/Admin_ComList.aspx?Key=" & Name & "&ComDomainMark=2"))
        Assert.DoesNotContain(Row(ID), A.GetPage("Admin/Admin_ComList.aspx?Key=" & Name & "&ComDomainMark=3"))
        Dim Html As String = A.GetPage(Url)
        ' The phone number saved earlier is shown back in the edit form's field.
        Assert.Contains("value=""010-87654321""", Html)
        ' Posting mark 2 puts the shop back on the mark-2 list.
        A.Submit(Url & "&act=save", Html, "ComMark", "2")
        Assert.Contains(Row(ID), A.GetPage(List & "2"))
    End Sub

    <Fact>
    Public Sub EditRefusesAMissingNameOrAreaAndABadDomain()
        Dim Name As String = "", ID As Integer = Shop(, Name)
        Dim A As Browser = Admin(), Url As String = "Admin/Admin_ComEdit.aspx?ID=" & ID
        Dim Html As String = A.GetPage(Url)
        ' All three refusals post over the same untouched HTML, so each attempt changes just one
        ' field.
        Assert.Contains("请填写商铺名称", A.Submit(Url & "&act=save", Html, "ComName", ""))
        Assert.Contains("请选择所在地区", A.Submit(Url & "&act=save", Html, "comcityid", "0"))
        Assert.Contains("域名不合法", A.Submit(Url & "&act=save", Html, "ComDomain", "not a domain"))
        ' ID 0 names no shop, so the edit page answers with its parameter error.
        Assert.Contains("参数错误", A.GetPage("Admin/Admin_ComEdit.aspx?ID=0"))
        ' The name is still on the page, so none of the refused saves changed it.
        Assert.Contains(Name, A.GetPage(Url))
    End Sub

    <Fact>
    Public Sub RecycleRestoreAndDeleteAShop()
        Dim Name As String = "", ID As Integer = Shop(, Name)
        Dim A As Browser = Admin()
        ' A non-numeric ID must delete nothing, so the shop is still listed afterwards.
        A.GetPage("Admin/Admin_ComList.aspx?Act=del&ID=x")
        Assert.Contains(Row(ID), A.GetPage("Admin/Admin_ComList.aspx?Key=" & Name))
        ' Deleting from the list moves the shop into the recycle bin instead of removing it.
        A.GetPage("Admin/Admin_ComList.aspx?Act=del&ID=" & ID)
        Assert.DoesNotContain(Row(ID), A.GetPage("Admin/Admin_ComList.aspx?Key=" & Name))
        Assert.Contains(Row(ID), A.GetPage("Admin/Admin_ComRecycler.aspx?Key=" & Name))
        ' Restoring brings it back to the list.
        A.GetPage("Admin/Admin_ComRecycler.aspx?Act=restore&ID=" & ID)
        Assert.Contains(Row(ID), A.GetPage("Admin/Admin_ComList.aspx?Key=" & Name))
        ' A permanent delete is only tried on a shop already in the bin, so it is moved there
        ' again first.
        A.GetPage("Admin/Admin_ComList.aspx?Act=del&ID=" & ID)
        A.GetPage("Admin/Admin_ComRecycler.aspx?Act=del&ID=" & ID)
        Assert.DoesNotContain(Row(ID), A.GetPage("Admin/Admin_ComRecycler.aspx?Key=" & Name))
        ' Once the shop is gone from the bin, its edit page no longer finds it.
        Assert.Contains("参数错误", A.GetPage("Admin/Admin_ComEdit.aspx?ID=" & ID))
    End Sub

    <Fact>
    Public Sub MenuAddEditDelete()
        Dim ID As Integer = Shop()
        Dim A As Browser = Admin(), Page As String = "Admin/Admin_ComMenu.aspx?ComID=" & ID & "&TID=0"
        ' Two menu rows are added. Home points at the index column; Elsewhere uses column type 0
        ' with its own URL.
        Dim Html As String = AddRows(A, Page, {"T_Name", "Home", "T_Selcoltype", "index", "T_Target", "_self", "T_OrderID", "1"}, {"T_Name", "Elsewhere", "T_Selcoltype", "0", "T_Url", "http://example.com/", "T_OrderID", "2"})
        ' IDs are looked up by name, so Ids(0) is Home and Ids(1) is Elsewhere, whatever order the
        ' page lists them in.
        Dim Ids = {"Home", "Elsewhere"}.Select(Function(n) Regex.Match(Html, "T_Name_(\d+)"" value=""" & n & """").Groups(1).Value).ToArray
        ' The custom link is renamed and its column type switched to product in a single edit.
        Assert.Contains("恭喜您！修改成功", A.Submit(Page & "&Act=edit", Html, "T_Name_" & Ids(1), "Products", "T_Selcoltype_" & Ids(1), "product"))
        Assert.Contains("删除成功", A.GetPage(Page & "&Act=del&T_ID=" & Ids(0)))
        Html = A.GetPage(Page)
        ' The expected markup shows the custom link and home options first, with product selected
        ' on the edited row.
        Assert.Contains("T_Selcoltype_" & Ids(1) & """><option value=""0"">自定义链接</option><option value=""index"">首页</option><option value=""product"" selected", Html)
        Assert.DoesNotContain("Home", Html)
        ' T_ID 0 is refused instead of deleting anything.
        Assert.Contains("非法提交", A.GetPage(Page & "&Act=del&T_ID=0"))
    End Sub

    <Fact>
    Public Sub OnlineContactsAddEditDelete()
        Dim ID As Integer = Shop()
        ' Three contacts are posted, but RowJob demands two listed rows, so one add must fail.
        ' Service, which has an empty number, must be absent. Support, the second listed row, is
        ' the one deleted. An empty name on Sales is refused before its number changes.
        Dim Html As String = RowJob(Admin(), "Admin/Admin_ComOnline.aspx?ComID=" & ID, "O_ID", {"O_Name_", ""}, "非法提交", {"O_Uin_", "654321"}, {"O_Name", "Sales", "O_Uin", "123456", "O_Type", "0"}, {"O_Name", "Service", "O_Uin", "", "O_Type", "0"}, {"O_Name", "Support", "O_Uin", "sup@example.com", "O_Type", "2"})
        Assert.DoesNotContain("Service", Html)
        Assert.DoesNotContain("Support", Html)
    End Sub

    <Fact>
    Public Sub OwnCategoriesAddRenameDelete()
        Dim ID As Integer = Shop()
        Dim A As Browser = Admin()
        ' T=1 selects news categories. Renaming the first row to the second row's name is refused
        ' as a duplicate, and the later rename and delete act on the same two rows.
        Dim Html As String = RowJob(A, "Admin/Admin_ComCategory.aspx?ComID=" & ID & "&T=1&TID=0", "T_ID", {"T_Name_", "Trade news"}, "重复", {"T_Name_", "Market news"}, {"T_Name", "Company news", "T_OrderID", "1"}, {"T_Name", "Trade news", "T_OrderID", "2"})
        Assert.DoesNotContain("Trade news", Html)
        ' The page without T and TID does not show the renamed category.
        Assert.DoesNotContain("Market news", A.GetPage("Admin/Admin_ComCategory.aspx?ComID=" & ID))
    End Sub

    <Fact>
    Public Sub AboutPagesAddEditDelete()
        Dim ID As Integer = Shop()
        Dim A As Browser = Admin()
        ' About pages follow the same in-place flow. An empty title is refused and "Where we are",
        ' the second row, is deleted.
        Dim Html As String = RowJob(A, "Admin/Admin_ComAboutList.aspx?ComID=" & ID, "A_ID", {"A_Title_", ""}, "非法提交", {"A_Title_", "About us"}, {"A_Title", "Who we are", "A_OrderID", "1"}, {"A_Title", "Where we are", "A_OrderID", "2"})
        Assert.DoesNotContain("Where we are", Html)
        ' The only remaining about page's link gives the ID for its full edit form.
        Dim Url As String = "Admin/Admin_ComAbout.aspx?ID=" & Found(Html, "Admin_ComAbout.aspx\?ID=(\d+)")(0)
        ' Fill sends Button1 with only the title, so an empty title alone triggers this refusal.
        Assert.Contains("请填写商铺介绍标题", Fill(A, Url, "A_Title", ""))
        Assert.Contains("修改成功", Fill(A, Url, "A_Title", "About us", "A_Text", "Founded in 1999."))
        ' The text comes back on a fresh load, not only in the save reply.
        Assert.Contains("Founded in 1999.", A.GetPage(Url))
    End Sub

    <Fact>
    Public Sub GuestbookReplyAndDelete()
        ' V is a fresh browser with no member signed in, so the messages are left by a visitor.
        Dim ID As Integer = Shop(), V As New Browser
        For Each Text As String In {"Do you deliver?", "Open on Sunday?"}
            ' The captcha is read through V itself, so it belongs to the same session that posts
            ' the message.
            Assert.Contains("留言成功", V.Post("Company/Message.aspx?ComID=" & ID & "&act=save", "Message", Text, "Contact", "tel 1", "Proof", ReadCaptcha(V)))
        Next
        Dim A As Browser = Admin(), Url As String = "Admin/Admin_ComMessage.aspx?ComID=" & ID
        Dim Html As String = A.GetPage(Url)
        ' The message page lists the newest first, so Ids(1) is the first message left.
        Dim Ids = Found(Html, "name=""ID"" value=""(\d+)""")
        Assert.Equal(2, Ids.Length)
        ' An empty reply is refused. Button1 is posted under its plain name here, not through
        ' Field.
        Assert.Contains("非法提交", A.Submit(Url, Html, "M_ID", Ids(0), "M_Reply", "", "Button1", "回复"))
        A.Submit(Url, Html, "M_ID", Ids(0), "M_Reply", "Yes, we do.", "Button1", "回复")
        ' Deleting Ids(1) removes "Do you deliver?", which the last check confirms, while the
        ' reply stays attached to Ids(0).
        A.GetPage(Url & "&act=del&ID=" & Ids(1))
        Html = A.GetPage(Url)
        Assert.Contains("Yes, we do.", Html)
        Assert.DoesNotContain("Do you deliver?", Html)
    End Sub

    <Fact>
    Public Sub ProductsFilterEditDelete()
        ' Shop(M) hands back the owner's signed-in browser, which the member-centre forms need.
        Dim M As Browser = Nothing, ID As Integer = Shop(M), A As Browser = Admin(), List As String = "Admin/Admin_ComProductList.aspx?ComID=" & ID
        ' Both products share category 1, price 30 and the same text, so only the title differs.
        Dim P() As String = Items(M, A, "UserCenter/ComProduct.aspx", List, "Admin_ComProduct.aspx", "P_Name", "P_CategoryID", "1", "P_Price", "30", "P_Text", "Made of steel.")
        ' The key filter keeps Beta and drops Alpha.
        Assert.DoesNotContain("Alpha", A.GetPage(List & "&key=Beta"))
        ' A price of 0 is refused on the older product's admin form.
        Assert.Contains("请填写价格", Fill(A, "Admin/Admin_ComProduct.aspx?ID=" & P(1), "P_Price", "0"))
        ' Here the title field is also the bad field, emptied to draw the name refusal. P_Tj marks
        ' the renamed product as recommended.
        EditAndDelete(A, List, "Admin_ComProduct.aspx", P, "P_Name", "P_Name", "", "请填写产品名称", "P_Tj")
        ' The Tj=1 filter lists Gamma because the edit ticked the recommended flag.
        Assert.Contains("Gamma", A.GetPage(List & "&Tj=1"))
    End Sub

    <Fact>
    Public Sub OrdersListViewAndPurge()
        Dim M As Browser = Nothing, ID As Integer = Shop(M), A As Browser = Admin()
        ' P_Ems gives each product an EMS fee of 10, which the order view shows later.
        Dim P() As String = Items(M, A, "UserCenter/ComProduct.aspx", "Admin/Admin_ComProductList.aspx?ComID=" & ID, "Admin_ComProduct.aspx", "P_Name", "P_CategoryID", "1", "P_Price", "30", "P_Ems", "10", "P_Text", "Made of steel.")
        ' The owner takes orders; a member orders two of the newer product (Beta) on its order form.
        Assert.Contains("修改成功", M.Submit("UserCenter/ComEdit.aspx?act=save", M.GetPage("UserCenter/ComEdit.aspx"), "comproductorderopen", "1"))
        Dim B As New Browser
        NewMember(B)
        ' P(0) is Beta, the newer product. The buyer is a separate new member, not the owner.
        Assert.Contains("预订成功", B.Post("Company/ProductOrder.aspx?ID=" & P(0) & "&act=save", "quantity", "2", "LogisticsType", "EMS", "realname", "Wang", "tel", "010-12345678",
                                        "mobile", "13800000000", "add", "Main Street 2", "zip", "100000"))
        ' The shop's order list must hold exactly one order link.
        Dim O() As String = Found(A.GetPage("Admin/Admin_ComProductOrder.aspx?ComID=" & ID), "Admin_ComViewProductOrder.aspx\?ID=(\d+)")
        Assert.Single(O)
        Dim Html As String = A.GetPage("Admin/Admin_ComViewProductOrder.aspx?ID=" & O(0))
        Assert.Contains(">Beta<", Html)
        Assert.Contains("Wang", Html)
        ' The EMS fee shown comes from the product's P_Ems of 10.
        Assert.Contains("EMS：10元", Html)
        Assert.DoesNotContain("Alpha", Html)
        ' Filtering orders by Alpha's ID finds none, since only Beta was ordered.
        Assert.Empty(Found(A.GetPage("Admin/Admin_ComProductOrder.aspx?PID=" & P(1)), "Admin_ComViewProductOrder.aspx\?ID=(\d+)"))
        ' ID 0 on the order view is refused.
        Assert.Contains("参数错误", A.GetPage("Admin/Admin_ComViewProductOrder.aspx?ID=0"))
        ' the purge takes orders over six months old only
        A.GetPage("Admin/Admin_ComProductOrder.aspx?act=del")
        ' The list after the purge equals the one before it, so the fresh order survives.
        Assert.Equal(O, Found(A.GetPage("Admin/Admin_ComProductOrder.aspx?ComID=" & ID), "Admin_ComViewProductOrder.aspx\?ID=(\d+)"))
    End Sub

    <Fact>
    Public Sub NewsSearchEditDelete()
        Dim M As Browser = Nothing, ID As Integer = Shop(M), A As Browser = Admin(), List As String = "Admin/Admin_ComNewsList.aspx?ComID=" & ID
        ' Category is evaluated before Items runs, so the news category exists when both items are
        ' posted.
        Dim N() As String = Items(M, A, "UserCenter/ComNews.aspx", List, "Admin_ComNews.aspx", "N_Title", "N_ComCategoryID", Category(A, ID, 1), "N_Text", "Come and see.")
        Assert.DoesNotContain("Alpha", A.GetPage(List & "&key=Beta"))
        ' News uses the same empty-title refusal and the N_Tj recommended flag.
        EditAndDelete(A, List, "Admin_ComNews.aspx", N, "N_Title", "N_Title", "", "请填写新闻标题", "N_Tj")
    End Sub

    <Fact>
    Public Sub CouponsFilterEditDelete()
        Dim M As Browser = Nothing, ID As Integer = Shop(M), A As Browser = Admin(), List As String = "Admin/Admin_ComCouponsList.aspx?ComID=" & ID
        ' Each coupon gets two separate picture uploads and a stop date entered without zero
        ' padding.
        Dim C() As String = Items(M, A, "UserCenter/ComCoupons.aspx", List, "Admin_ComCoupons.aspx", "C_Title", "C_Text", "At the till.", "C_StopDate", "2030-1-1", "C_PreviewPic", "{pic}", "C_Pic", "{pic}")
        ' The stop date entered unpadded comes back zero-padded in yyyy-MM-dd form on the newest
        ' coupon's edit page.
        Assert.Contains("value=""2030-01-01""", A.GetPage("Admin/Admin_ComCoupons.aspx?ID=" & C(0)))
        ' A stop date of "soon" is the mistake, refused with the validity-period text.
        EditAndDelete(A, List, "Admin_ComCoupons.aspx", C, "C_Title", "C_StopDate", "soon", "请选择有效期", "C_Tj")
        ' Gamma is listed under the recommended filter, set through C_Tj.
        Assert.Contains("Gamma", A.GetPage(List & "&Tj=1"))
    End Sub

    <Fact>
    Public Sub PhotosSearchEditDelete()
        Dim M As Browser = Nothing, ID As Integer = Shop(M), A As Browser = Admin(), List As String = "Admin/Admin_ComPhotosList.aspx?ComID=" & ID
        ' Photos need a category of type 3 and an uploaded picture.
        Dim P() As String = Items(M, A, "UserCenter/ComPhotos.aspx", List, "Admin_ComPhotos.aspx", "P_Title", "P_ComCategoryID", Category(A, ID, 3), "P_Pic", "{pic}", "P_Text", "Our shop.")
        Assert.DoesNotContain("Alpha", A.GetPage(List & "&key=Beta"))
        ' No flag is passed, so only the title is saved. The refusal text expected is the same one
        ' the news form gives.
        EditAndDelete(A, List, "Admin_ComPhotos.aspx", P, "P_Title", "P_Title", "", "请填写新闻标题")
    End Sub

    <Fact>
    Public Sub AdsEditDelete()
        Dim M As Browser = Nothing, ID As Integer = Shop(M), A As Browser = Admin(), List As String = "Admin/Admin_ComAdList.aspx?ComID=" & ID
        Dim Ad() As String = Items(M, A, "UserCenter/ComAd.aspx", List, "Admin_ComAd.aspx", "A_Title", "A_Url", "http://example.com/", "A_Pic", "{pic}")
        ' The ad's link field, emptied, is the mistake refused.
        EditAndDelete(A, List, "Admin_ComAd.aspx", Ad, "A_Title", "A_Url", "", "请填写广告链接")
    End Sub

    <Fact>
    Public Sub DeletingAReviewRecomputesTheRatings()
        ' The shop starts with no reviews, so the totals below count only these two.
        Dim ID As Integer = Shop()
        ' Two members review the shop on its front (one review a day each): one gives 5 points, the other 1.
        For Each R As String() In {New String() {"5", "Great tea"}, New String() {"1", "Too slow"}}
            Dim B As New Browser
            NewMember(B)
            ' All four rating fields get the same score, so one review is wholly 5 and the other
            ' wholly 1.
            Assert.Contains("点评成功", B.Post("Company/Comments.aspx?ComID=" & ID & "&act=save", "Comments_0", R(0), "Comments_1", R(0), "Comments_2", R(0), "Comments_3", R(0),
                                            "Text", R(1), "Proof", ReadCaptcha(B)))
        Next
        Dim A As Browser = Admin(), Url As String = "Admin/Admin_ComComments.aspx?ComID=" & ID
        ' One good review out of two gives 50%.
        Assert.Contains("共 2 条，好评率 50%", A.GetPage("Admin/Admin_ComEdit.aspx?ID=" & ID))
        Dim C() As String = Found(A.GetPage(Url), "name=""ID"" value=""(\d+)""")
        Assert.Equal(2, C.Length)
        ' Reviews list newest first, so C(0) is "Too slow".
        A.GetPage(Url & "&act=del&ID=" & C(0))
        Dim Html As String = A.GetPage(Url)
        Assert.Contains("Great tea", Html)
        Assert.DoesNotContain("Too slow", Html)
        ' With only the 5-point review left, the figures become one review at 100%, showing the
        ' totals are recomputed on delete.
        Assert.Contains("共 1 条，好评率 100%", A.GetPage("Admin/Admin_ComEdit.aspx?ID=" & ID))
    End Sub
End Class
