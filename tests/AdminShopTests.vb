' Site admin, shops: the shop list, editing, the recycle bin and a shop's items (issue 9).
Public Class AdminShopTests
    ' A signed-in member with a new shop; gives the shop's ID and name.
    Private Shared Function Shop(ByRef ComID As Integer, ByRef Name As String) As Browser
        Dim M As New Browser
        NewMember(M)
        Name = NewShop(M)
        ComID = MemberID(M)
        Return M
    End Function

    ' The full name of a server control's field (inside a master page it carries the container's prefix).
    Private Shared Function Field(ByVal Html As String, ByVal ID As String) As String
        Return Regex.Match(Html, "name=""([^""]*\$)?" & ID & """").Value.Split(""""c)(1)
    End Function

    ' Rows the shop front only takes behind a captcha (guestbook, reviews) are put in with psql.
    Private Shared Sub Seed(ByVal Sql As String)
        Dim P As Diagnostics.Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("psql", "-h 127.0.0.1 -p 5433 -U postgres -q -v ON_ERROR_STOP=1 velrolor") With {.RedirectStandardInput = True, .UseShellExecute = False})
        P.StandardInput.Write(Sql)
        P.StandardInput.Close()
        P.WaitForExit()
        Assert.Equal(0, P.ExitCode)
    End Sub

    <Fact>
    Public Sub ListFindsAShopByNameAndState()
        Dim ID As Integer, Name As String = ""
        Shop(ID, Name)
        Dim A As Browser = Admin()
        Assert.Contains(">" & Name & "</", A.GetPage("Admin/Admin_ComList.aspx?Key=" & Name))
        Assert.Contains(">" & Name & "</", A.GetPage("Admin/Admin_ComList.aspx?ComMark=2&Key=" & Name))
        Assert.DoesNotContain(">" & Name & "</", A.GetPage("Admin/Admin_ComList.aspx?ComMark=1&Key=" & Name))
    End Sub

    <Fact>
    Public Sub EditSavesProfileAndApproval()
        Dim ID As Integer, Name As String = ""
        Shop(ID, Name)
        Dim A As Browser = Admin(), Url As String = "Admin/Admin_ComEdit.aspx?ID=" & ID
        Assert.Contains("修改成功", A.Submit(Url & "&act=save", A.GetPage(Url), "ComMark", "1", "ComTel", "010-87654321", "ComDomain", Name.ToLower & ".example.com", "ComDomainStopDate", "2030-1-1", "ComDomainMark", "1"))
        Assert.Contains(">" & Name & "</", A.GetPage("Admin/Admin_ComList.aspx?ComMark=1&Key=" & Name))
        Assert.Contains(Name.ToLower & ".example.com 已审核", A.GetPage("Admin/Admin_ComList.aspx?Key=" & Name))
        Dim Html As String = A.GetPage(Url)
        Assert.Contains("value=""010-87654321""", Html)
        A.Submit(Url & "&act=save", Html, "ComMark", "2")
        Assert.Contains(">" & Name & "</", A.GetPage("Admin/Admin_ComList.aspx?ComMark=2&Key=" & Name))
    End Sub

    <Fact>
    Public Sub EditRefusesAMissingNameOrAreaAndABadDomain()
        Dim ID As Integer, Name As String = ""
        Shop(ID, Name)
        Dim A As Browser = Admin(), Url As String = "Admin/Admin_ComEdit.aspx?ID=" & ID
        Dim Html As String = A.GetPage(Url)
        Assert.Contains("请填写商铺名称", A.Submit(Url & "&act=save", Html, "ComName", ""))
        Assert.Contains("请选择所在地区", A.Submit(Url & "&act=save", Html, "comcityid", "0"))
        Assert.Contains("域名不合法", A.Submit(Url & "&act=save", Html, "ComDomain", "not a domain"))
        Assert.Contains("参数错误", A.GetPage("Admin/Admin_ComEdit.aspx?ID=0"))
        Assert.Contains(Name, A.GetPage(Url))
    End Sub

    <Fact>
    Public Sub RecycleRestoreAndDeleteAShop()
        Dim ID As Integer, Name As String = ""
        Shop(ID, Name)
        Dim A As Browser = Admin()
        A.GetPage("Admin/Admin_ComList.aspx?Act=del&ID=x")
        Assert.Contains(">" & Name & "</", A.GetPage("Admin/Admin_ComList.aspx?Key=" & Name))
        A.GetPage("Admin/Admin_ComList.aspx?Act=del&ID=" & ID)
        Assert.DoesNotContain(">" & Name & "</", A.GetPage("Admin/Admin_ComList.aspx?Key=" & Name))
        Assert.Contains(">" & Name & "</", A.GetPage("Admin/Admin_ComRecycler.aspx?Key=" & Name))
        A.GetPage("Admin/Admin_ComRecycler.aspx?Act=restore&ID=" & ID)
        Assert.Contains(">" & Name & "</", A.GetPage("Admin/Admin_ComList.aspx?Key=" & Name))
        A.GetPage("Admin/Admin_ComList.aspx?Act=del&ID=" & ID)
        A.GetPage("Admin/Admin_ComRecycler.aspx?Act=del&ID=" & ID)
        Assert.DoesNotContain(">" & Name & "</", A.GetPage("Admin/Admin_ComRecycler.aspx?Key=" & Name))
        Assert.Contains("参数错误", A.GetPage("Admin/Admin_ComEdit.aspx?ID=" & ID))
    End Sub

    <Fact>
    Public Sub MenuAddEditDelete()
        Dim ID As Integer, Name As String = ""
        Shop(ID, Name)
        Dim A As Browser = Admin(), Url As String = "Admin/Admin_ComMenu.aspx?ComID=" & ID & "&TID=0&Act="
        A.GetPage("Admin/Admin_ComMenu.aspx?ComID=" & ID)
        A.Post(Url & "add", "T_Name", "Home", "T_Selcoltype", "index", "T_Target", "_self", "T_OrderID", "1")
        A.Post(Url & "add", "T_Name", "Elsewhere", "T_Selcoltype", "0", "T_Url", "http://example.com/", "T_OrderID", "2")
        Dim Html As String = A.GetPage("Admin/Admin_ComMenu.aspx?ComID=" & ID)
        Dim Ids = {"Home", "Elsewhere"}.Select(Function(n) Regex.Match(Html, "T_Name_(\d+)"" value=""" & n & """").Groups(1).Value).ToArray
        Assert.Contains("恭喜您！修改成功", A.Submit(Url & "edit", Html, "T_Name_" & Ids(1), "Products", "T_Selcoltype_" & Ids(1), "product"))
        Assert.Contains("删除成功", A.GetPage(Url & "del&T_ID=" & Ids(0)))
        Html = A.GetPage("Admin/Admin_ComMenu.aspx?ComID=" & ID)
        Assert.Contains("T_Selcoltype_" & Ids(1) & """><option value=""0"">自定义链接</option><option value=""index"">首页</option><option value=""product"" selected", Html)
        Assert.DoesNotContain("Home", Html)
        Assert.Contains("非法提交", A.GetPage(Url & "del&T_ID=0"))
    End Sub

    <Fact>
    Public Sub OnlineContactsAddEditDelete()
        Dim ID As Integer, Name As String = ""
        Shop(ID, Name)
        Dim A As Browser = Admin(), Url As String = "Admin/Admin_ComOnline.aspx?ComID=" & ID & "&Act="
        A.GetPage("Admin/Admin_ComOnline.aspx?ComID=" & ID)
        A.Post(Url & "add", "O_Name", "Sales", "O_Uin", "123456", "O_Type", "0")
        A.Post(Url & "add", "O_Name", "Service", "O_Uin", "", "O_Type", "0")
        A.Post(Url & "add", "O_Name", "Support", "O_Uin", "sup@example.com", "O_Type", "2")
        Dim Html As String = A.GetPage("Admin/Admin_ComOnline.aspx?ComID=" & ID)
        Assert.DoesNotContain("Service", Html)
        Dim Ids = Regex.Matches(Html, "name=""O_ID"" value=""(\d+)""").Select(Function(m) m.Groups(1).Value).ToArray
        Assert.Equal(2, Ids.Length)
        Assert.Contains("非法提交", A.Submit(Url & "edit", Html, "O_Name_" & Ids(0), ""))
        Assert.Contains("修改成功", A.Submit(Url & "edit", Html, "O_Uin_" & Ids(0), "654321"))
        Assert.Contains("删除成功", A.GetPage(Url & "del&O_ID=" & Ids(1)))
        Html = A.GetPage("Admin/Admin_ComOnline.aspx?ComID=" & ID)
        Assert.Contains("654321", Html)
        Assert.DoesNotContain("Support", Html)
    End Sub

    <Fact>
    Public Sub OwnCategoriesAddRenameDelete()
        Dim ID As Integer, Name As String = ""
        Shop(ID, Name)
        Dim A As Browser = Admin(), Url As String = "Admin/Admin_ComCategory.aspx?ComID=" & ID & "&T=1&TID=0&Act="
        A.GetPage("Admin/Admin_ComCategory.aspx?ComID=" & ID & "&T=1")
        A.Post(Url & "add", "T_Name", "Company news", "T_OrderID", "1")
        A.Post(Url & "add", "T_Name", "Trade news", "T_OrderID", "2")
        Dim Html As String = A.GetPage("Admin/Admin_ComCategory.aspx?ComID=" & ID & "&T=1")
        Dim Ids = Regex.Matches(Html, "name=""T_ID"" value=""(\d+)""").Select(Function(m) m.Groups(1).Value).ToArray
        Assert.Equal(2, Ids.Length)
        Assert.DoesNotContain("Trade news", A.GetPage("Admin/Admin_ComCategory.aspx?ComID=" & ID))
        Assert.Contains("重复", A.Submit(Url & "edit", Html, "T_Name_" & Ids(1), "Company news"))
        Assert.Contains("修改成功", A.Submit(Url & "edit", Html, "T_Name_" & Ids(1), "Market news"))
        Assert.Contains("T=1&TID=0'", A.GetPage(Url & "del&T_ID=" & Ids(0)))
        Html = A.GetPage("Admin/Admin_ComCategory.aspx?ComID=" & ID & "&T=1")
        Assert.Contains("Market news", Html)
        Assert.DoesNotContain("Company news", Html)
    End Sub

    <Fact>
    Public Sub AboutPagesAddEditDelete()
        Dim ID As Integer, Name As String = ""
        Shop(ID, Name)
        Dim A As Browser = Admin(), Url As String = "Admin/Admin_ComAboutList.aspx?ComID=" & ID & "&Act="
        A.GetPage("Admin/Admin_ComAboutList.aspx?ComID=" & ID)
        A.Post(Url & "add", "A_Title", "Who we are", "A_OrderID", "1")
        A.Post(Url & "add", "A_Title", "Where we are", "A_OrderID", "2")
        Dim Ids = Regex.Matches(A.GetPage("Admin/Admin_ComAboutList.aspx?ComID=" & ID), "Admin_ComAbout.aspx\?ID=(\d+)").Select(Function(m) m.Groups(1).Value).ToArray
        Assert.Equal(2, Ids.Length)
        Dim Html As String = A.GetPage("Admin/Admin_ComAbout.aspx?ID=" & Ids(0))
        Assert.Contains("请填写商铺介绍标题", A.Submit("Admin/Admin_ComAbout.aspx?ID=" & Ids(0), Html, "A_Title", "", "Button1", "保存"))
        Assert.Contains("修改成功", A.Submit("Admin/Admin_ComAbout.aspx?ID=" & Ids(0), Html, "A_Title", "About us", "A_Text", "Founded in 1999.", "Button1", "保存"))
        Assert.Contains("Founded in 1999.", A.GetPage("Admin/Admin_ComAbout.aspx?ID=" & Ids(0)))
        Assert.Contains("删除成功", A.GetPage(Url & "del&A_ID=" & Ids(1)))
        Html = A.GetPage("Admin/Admin_ComAboutList.aspx?ComID=" & ID)
        Assert.Contains("About us", Html)
        Assert.DoesNotContain("Where we are", Html)
    End Sub

    <Fact>
    Public Sub GuestbookReplyAndDelete()
        Dim ID As Integer, Name As String = ""
        Shop(ID, Name)
        Seed("Insert Into YT_ComMessage (M_Message,M_Contact,M_ComID) Values ('Do you deliver?','tel 1'," & ID & "),('Open on Sunday?','tel 2'," & ID & ");")
        Dim A As Browser = Admin(), Url As String = "Admin/Admin_ComMessage.aspx?ComID=" & ID
        Dim Html As String = A.GetPage(Url)
        Dim Ids = Regex.Matches(Html, "name=""ID"" value=""(\d+)""").Select(Function(m) m.Groups(1).Value).ToArray
        Assert.Equal(2, Ids.Length)
        Assert.Contains("非法提交", A.Submit(Url, Html, "M_ID", Ids(0), "M_Reply", "", "Button1", "回复"))
        A.Submit(Url, Html, "M_ID", Ids(0), "M_Reply", "Yes, we do.", "Button1", "回复")
        A.GetPage(Url & "&act=del&ID=" & Ids(1))
        Html = A.GetPage(Url)
        Assert.Contains("Yes, we do.", Html)
        Assert.DoesNotContain("Do you deliver?", Html)
    End Sub
End Class
