Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Drawing
Imports System.Web
Imports VelroLor.Comm
Imports VelroLor.Data
Public Class _NEWSSEARCH
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Filled in Page_Load by YTGlobal.GetCID and then copied onto the template; CPath also serves
    ''' as the prefix in the N_CityPath Like filter.
    ''' </summary>
    Private CID As Integer
    Private CPath As String = ""
    Private CPID As Integer
    Private CName As String = ""
    Private CRootID As Integer
    Private NID As Integer
    ''' <summary>
    ''' Filled by YTGlobal.CheckNID from the NID query value; NPath serves as the prefix in the
    ''' N_CategoryPath Like filter.
    ''' </summary>
    Private NPath As String = ""
    Private NPID As Integer
    Private NName As String = ""
    Private NRootID As Integer
    ''' <summary>
    ''' Builds the search filter, sort order and paging from the query string, then renders the
    ''' "newssearch" template; list, count and pager labels in the template are answered by the
    ''' Other object attached to it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '获取city参数
        Call YTGlobal.GetCID(CID, CPath, CPID, CName, CRootID)
        '获取Category参数
        NID = YTGlobal.Strint(Request.QueryString("NID"))
        Call YTGlobal.CheckNID(NID, NPath, NPID, NName, NRootID)
        Dim Key As String = ""
        ' Key stays empty when the query has no Key, and an empty Key adds no title condition
        ' below.
        If Not IsNothing(Request.QueryString("Key")) Then
            Key = YTGlobal.ReplaceTitle(Request.QueryString("Key"))
        End If
        Dim Order As String
        Dim CurrentPageIndex As Integer = YTGlobal.Strint(Request.QueryString("Page"))
        ' A missing, zero or non-numeric Page value becomes page 1.
        If CurrentPageIndex < 1 Then CurrentPageIndex = 1
        Dim PageSize As Integer
        Dim ShowT As String
        Dim ShowH As String
        Dim ShowC As String
        Dim ShowF As String

        '读取模板
        Dim T As New VelroLor.Comm.Template
        T.CID = CID
        T.CPath = CPath
        T.CPID = CPID
        T.CName = CName
        T.CRootID = CRootID
        T.NID = NID
        T.NPath = NPath
        T.NPID = NPID
        T.NName = NName
        T.NRootID = NRootID
        Dim ssss As String = T.LoadTemplate("newssearch")
        ' The template is cut on the ∮ character into at least five pieces: pieces 0 to 3 are
        ' rendered, and piece 4 holds the default page size.
        Dim Page() As String = Split(ssss, "∮")
        ssss = Nothing
        ' With fewer than five pieces the page writes an error and ends the response, so Page(4)
        ' below is never read out of range.
        If UBound(Page) < 4 Then
            Page = Nothing
            T = Nothing
            YTGlobal.ShowErr("模板文件错误！")
            Response.End()
        End If
        ' Page size comes from s, then from template piece 4, then falls back to 10. For example,
        ' with no s and Page(4) = "20" the size is 20; if both are absent or zero it is 10.
        PageSize = YTGlobal.Strint(Request.QueryString("s"))
        If PageSize = 0 Then
            PageSize = YTGlobal.Strint(Page(4))
        End If
        If PageSize = 0 Then PageSize = 10
        ' N_Mark=0 is always part of the filter; city, category and title conditions are appended
        ' only when set.
        Dim WhereStr As String = "N_Mark=0"
        If CID > 0 Then
            WhereStr += " And N_CityPath Like '" & CPath & "%'"
        End If
        If NID > 0 Then
            WhereStr += " And N_CategoryPath Like '" & NPath & "%'"
        End If
        If Key <> "" Then
            ' Single quotes in the key are doubled so the key stays inside the SQL string literal.
            WhereStr += " And N_Title Like '%" & Replace(Key, "'", "''") & "%'"
        End If
        Order = "Order By "
        ' o=1, 2 or 3 puts one extra sort column first, with N_ID Desc always last. For example,
        ' o=3 gives "Order By N_Popularity Desc,N_ID Desc"; any other value gives only "Order By
        ' N_ID Desc".
        Select Case YTGlobal.Strint(Request.QueryString("o"))
            Case 1
                Order += "N_Tj Desc,"
            Case 2
                Order += "N_Hdp Desc,"
            Case 3
                Order += "N_Popularity Desc,"
        End Select
        Order += "N_ID Desc"

        '替换模板导航
        ShowT = Page(0)
        ShowH = Page(1)
        ShowC = Page(2)
        ShowF = Page(3)
        Page = Nothing
        ' The label handler must hold the filter, order and paging before ShowTemplate runs,
        ' because the template's labels read these values while rendering.
        T.OtherLabelObject = New Other
        T.OtherLabelObject.WhereStr = WhereStr
        T.OtherLabelObject.OrderStr = Order
        T.OtherLabelObject.PageSize = PageSize
        T.OtherLabelObject.CurrentPageIndex = CurrentPageIndex
        ' The head is built from the first three pieces and written first; the footer piece is
        ' rendered and written after it.
        Response.Write(T.ShowTemplate("", YTGlobal.Head(T, ShowT, ShowH, ShowC)))
        Response.Write(T.ShowTemplate("", ShowF))
        T.OtherLabelObject = Nothing
        T = Nothing

    End Sub
    ''' <summary>
    ''' Answers the search page's template labels from the filter, order and paging set by
    ''' Page_Load, and computes the record count only once per object.
    ''' </summary>
    Public Class Other
        ''' <summary>
        ''' -1 marks "not counted yet". PageCount starts at 1, so an empty result still reports one
        ''' page.
        ''' </summary>
        Private RecordCount = -1
        Private PageCount = 1
        Public PageSize As Integer
        Public CurrentPageIndex As Integer
        Public WhereStr As String
        Public OrderStr As String
        ''' <summary>
        ''' 获取记录总数
        ''' </summary>
        Public Sub ExeCount()
            ' Several labels call this, but only the first call queries the database; later calls
            ' reuse the stored counts.
            If RecordCount = -1 Then
                RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(N_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "News] Where " & WhereStr))
                If RecordCount > 0 Then
                    ' Pages are rounded up: 25 records at 10 per page gives 25 Mod 10 = 5, so 25 \
                    ' 10 + 1 = 3 pages; 20 records gives exactly 2.
                    If RecordCount Mod PageSize = 0 Then
                        PageCount = RecordCount \ PageSize
                    Else
                        PageCount = RecordCount \ PageSize + 1
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' 搜索结果列表
        ''' </summary>
        Public Function NewsSearchList(ByVal Argument As String) As String
            Dim DR As SqlDataReader
            Dim sTable As String
            ' An argument starting with "my_" names a stored label whose text is loaded; any other
            ' argument is itself the row template.
            If Left(Argument, 3) = "my_" Then
                sTable = YTGlobal.LoadLabel(Argument)
            Else
                sTable = Argument
            End If
            If sTable = "" Then
                ' An empty row template returns an error text that wraps the argument between two
                ' marker characters.
                Return Chr(-24144) & Argument & Chr(-24143) & "标签不存在或非法!"
            Else
                Dim sBody As New System.Text.StringBuilder
                ' The YT_Page procedure receives the cached RecordCount. OtherLabel calls ExeCount
                ' before this method, so the count is already known when the list is requested
                ' through a label.
                DR = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", _
                    New SqlParameter("@Fieldstr", "N_ID,N_Title,N_CityID,N_CityPath,N_CategoryID,N_CategoryPath,N_Url,N_Previewpic,N_Text,N_Source,N_Author,N_Popularity,N_Tj,N_Hdp,N_RanNum,N_StartDate"), _
                    New SqlParameter("@tblName", ConfigurationManager.AppSettings("TablePrefix") & "News"), _
                    New SqlParameter("@Where", WhereStr), _
                    New SqlParameter("@Orderby", OrderStr), _
                    New SqlParameter("@pageSize", PageSize), _
                    New SqlParameter("@page", CurrentPageIndex), _
                    New SqlParameter("@Counts", RecordCount))
                If DR.HasRows Then
                    While DR.Read
                        Dim sContent As String = sTable
                        For i As Integer = 0 To DR.FieldCount - 1
                            ' Each column fills the placeholder named by its lowercased name minus
                            ' the first two characters. For example, N_Title replaces {@title@}
                            ' and N_Previewpic replaces {@previewpic@}.
                            sContent = Replace(sContent, "{@" & Mid(LCase(DR.GetName(i)), 3) & "@}", DR(i).ToString)
                        Next
                        sBody.Append(sContent)
                    End While
                    NewsSearchList = sBody.ToString
                    sBody = Nothing
                Else
                    ' When no row matches, a fixed text is returned; the reader is closed in both
                    ' cases.
                    NewsSearchList = "暂无"
                End If
                DR.Close()
            End If
        End Function
        ''' <summary>
        ''' Dispatches on the label name without regard to case; an unknown label returns its name
        ''' unchanged.
        ''' </summary>
        Public Function OtherLabel(ByVal L As String, ByVal A As String) As String
            Dim Lab As String = LCase(L)
            Select Case Lab
                Case "newssearchlist" '搜索结果列表标签
                    Call ExeCount()
                    OtherLabel = NewsSearchList(A)
                Case "counts"
                    Call ExeCount()
                    OtherLabel = RecordCount
                Case "nextpage"
                    Call ExeCount()
                    Dim las() As String
                    ' SplitArgument is expected to yield at least three parts: the first two are
                    ' parsed as integers and the third is passed to NextPage as text.
                    las = YTGlobal.SplitArgument(A, 2)
                    OtherLabel = YTGlobal.NextPage(RecordCount, PageSize, CurrentPageIndex, PageCount, YTGlobal.Strint(las(0)), YTGlobal.Strint(las(1)), las(2))
                    las = Nothing
                Case Else '自定义函数
                    OtherLabel = L
            End Select
        End Function
    End Class
End Class
''' <summary>
''' Receives the payment service's server notification, verifies it with the seller's partner id and
''' key, and moves the stored order status forward one step at a time.
''' </summary>
Public Class _notify_url
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' All posted fields, sorted by key, are handed to the signature check; an empty post gets
        ' a plain-text reply and nothing else.
        Dim sPara As SortedDictionary(Of String, String) = GetRequestPost()
        If sPara.Count > 0 Then
            Dim ID As String
            ' Val turns a non-numeric order number into 0, which matches no order, so the reply is
            ' "fail".
            ID = Val(Request.Form("out_trade_no"))
            Dim S As System.Data.DataTable
            Dim AlipayPartner As String = ""
            Dim Key As String = ""
            Dim TradeStatus As String = ""
            ' Joins the order to its seller's user row so that verification uses that seller's
            ' credentials and the order's current status.
            S = DbHelper.ExecuteDataset("Select U_AlipayPartner,U_AlipayKey,U_AlipayEmail,O_TradeStatus From [" & ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder] INNER JOIN [" & ConfigurationManager.AppSettings("TablePrefix") & "User] ON U_ID=O_ComId Where O_ID=" & ID).Tables(0)
            If S.Rows.Count = 0 Then
                S.Dispose()
                S = Nothing
                Response.Write("fail")
                Return
            End If
            AlipayPartner = S.Rows(0)("U_AlipayPartner").ToString
            Key = S.Rows(0)("U_AlipayKey").ToString
            TradeStatus = S.Rows(0)("O_TradeStatus").ToString
            S.Dispose()
            S = Nothing
            ' Verification uses the gbk charset and MD5 signing. ResponseTxt and Mysign are read
            ' from the same object below.
            Dim aliNotify As New VelroLor.Comm.AlipayClass.AlipayNotify(sPara, Request.Form("notify_id"), AlipayPartner, Key, "gbk", "MD5", "http")
            Dim verifyResult As String = aliNotify.ResponseTxt
            Dim sign As String = Request.Form("sign")
            Dim mysign As String = aliNotify.Mysign

            ' Both the remote check must answer "true" and the posted sign must equal the locally
            ' computed one; otherwise only "fail" is written.
            If verifyResult = "true" AndAlso sign = mysign Then
                Dim ls As String = "responseTxt=" & verifyResult & vbLf & " notify_url_log:sign=" & Request.Form("sign") & "&mysign=" & mysign & vbLf & " notify回来的参数：" & aliNotify.PreSignStr
                Dim trade_no As String = Request.Form("trade_no")
                Dim price As String = Request.Form("price")
                Dim subject As String = Request.Form("subject")
                Dim body As String = Request.Form("body")
                Dim buyer_email As String = Request.Form("buyer_email")
                Dim trade_status As String = Request.Form("trade_status")
                ' Each incoming status is kept only if the stored status is its predecessor in the
                ' chain "2", WAIT_BUYER_PAY, WAIT_SELLER_SEND_GOODS, WAIT_BUYER_CONFIRM_GOODS,
                ' TRADE_FINISHED. For example, a stored WAIT_BUYER_PAY with an incoming
                ' WAIT_BUYER_CONFIRM_GOODS clears the value, so no update happens.
                If trade_status = "WAIT_BUYER_PAY" Then ' 交易创建 / 等待买家付款
                    'WAIT_BUYER_PAY 交易创建 WAIT_BUYER_PAY 正常支付过程的中间状态，买家点击“确认付款”后，可以返回交易成功，或交易失败状态
                    If TradeStatus <> "2" Then
                        trade_status = ""
                    End If
                    Response.Write("success")
                ElseIf trade_status = "WAIT_SELLER_SEND_GOODS" Then ' 买家已付款 /  卖家已发货
                    If TradeStatus <> "WAIT_BUYER_PAY" Then
                        trade_status = ""
                    End If
                    Response.Write("success")
                ElseIf trade_status = "WAIT_BUYER_CONFIRM_GOODS" Then ' 卖家已发货 / 等待买家收货
                    If TradeStatus <> "WAIT_SELLER_SEND_GOODS" Then
                        trade_status = ""
                    End If
                    Response.Write("success")
                ElseIf trade_status = "TRADE_FINISHED" Then
                    If TradeStatus <> "WAIT_BUYER_CONFIRM_GOODS" Then
                        trade_status = ""
                    End If
                    Response.Write("success")
                Else
                    ' An unrecognized status is logged to "<ID>-5.txt"; it is not cleared, so the
                    ' update below still stores it.
                    Call YTGlobal.WriteFile(ID & "-5.txt", ls & TradeStatus)
                    Response.Write("success")
                End If
                ' Every verified notification is logged to a file named by order id and timestamp,
                ' with the stored and the kept status.
                Call YTGlobal.WriteFile(ID & "-" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".txt", ls & TradeStatus & "|" & trade_status)
                ' An empty trade_status means the transition was rejected and the order row stays
                ' unchanged.
                If trade_status <> "" Then
                    DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder] Set O_TradeStatus='" & trade_status & "',O_trade_no='" & Replace(trade_no, "'", "''") & "' Where O_ID=" & ID)
                End If
            Else
                Response.Write("fail")
            End If
        Else
            Response.Write("无通知参数")
        End If
    End Sub
    ''' <summary>
    ''' Copies every posted form field into a dictionary sorted by key, which gives the fixed
    ''' parameter order the signature check needs.
    ''' </summary>
    Public Function GetRequestPost() As SortedDictionary(Of String, String)
        Dim i As Integer = 0
        Dim sArray As New SortedDictionary(Of String, String)
        Dim coll As System.Collections.Specialized.NameValueCollection
        coll = Request.Form
        Dim requestItem() As String = coll.AllKeys
        For i = 0 To requestItem.Length - 1
            sArray.Add(requestItem(i), Request.Form(requestItem(i)))
        Next
        Return sArray
    End Function
End Class
''' <summary>
''' Saves one report per listing per client IP, replying with a plain-text message for each outcome.
''' </summary>
Public Class _REPORTSAVE
    Inherits System.Web.UI.Page
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call YTGlobal.ChkPost()
        Call YTGlobal.CheckCode()
        Dim ID As Integer = YTGlobal.Strint(Request.QueryString("ID"))
        ' The text is URL-decoded before ReplaceText; an empty result stops here with a message.
        Dim Text As String = YTGlobal.ReplaceText(Server.UrlDecode(Request.Form("Text")))
        If Text = "" Then
            Response.Write("请填写内容。")
            Return
        End If
        ' The listing must have I_Mark=1 and a stop date of today or later. When no row matches,
        ' ExecuteScalar gives Nothing, Convert.ToInt32 turns that into 0, and the request is
        ' rejected.
        If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select I_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_Mark=1 And I_StopDate>='" & Date.Today & "' And I_ID=" & ID)) = 0 Then
            Response.Write("参数错误。")
            Return
        End If
        ' An existing report for the same listing from the same IP blocks a second one.
        If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Top 1 R_Adid From [" & ConfigurationManager.AppSettings("TablePrefix") & "InfoReport] Where R_Adid=" & ID & " And R_IP='" & YTGlobal.getIP & "'")) > 0 Then
            Response.Write("您已举报,请不要重复提交！")
            Return
        End If
        DbHelper.ExecuteNonQuery("Insert into [" & ConfigurationManager.AppSettings("TablePrefix") & "InfoReport] (R_Adid,R_Text,R_IP) values (" & ID & ",'" & Text & "','" & YTGlobal.getIP & "')")
        Response.Write("举报成功，感谢您的支持。")
    End Sub

End Class
''' <summary>
''' Renders a stored phone number as an image. T=1 reads a listing's phone, T=2 a user's company
''' phone, and any other value a user's own phone.
''' </summary>
Public Class ShowPhone
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A single space is the fallback, so the image is never zero pixels wide;
        ' System.Drawing.Bitmap rejects a width of 0.
        Dim Phone As String = " "
        Dim Id As Integer
        Dim T As Integer
        Id = Val(Request.QueryString("Id"))
        T = Val(Request.QueryString("T"))
        ' An Id of 0 or less skips the lookup and draws a blank one-character image.
        If Id > 0 Then
            If T = 1 Then
                Phone = Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select I_Tel From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_ID=" & Id))
            ElseIf T = 2 Then
                Phone = Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComTel From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & Id))
            Else
                Phone = Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select U_Tel From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & Id))
            End If
        End If
        ' A missing row or an empty column yields "", which is turned back into a space for the
        ' same width reason.
        If Phone = "" Then Phone = " "
        CreatePhoneImage.DrawImage(Phone)
    End Sub
End Class
Public Class CreatePhoneImage
    Public Shared Sub DrawImage(ByVal Phone As String)
        Dim ci As New CreatePhoneImage
        ci.CreatePhoneImages(Phone)
    End Sub
    Private Sub CreatePhoneImages(ByVal checkCode As String)
        ' Width is 12 pixels per character, so an 11-digit number gives a 132 by 23 image.
        Dim rWidth As Integer = checkCode.Length * 12
        Dim rHeight As Integer = 23
        Dim image As New System.Drawing.Bitmap(rWidth, rHeight)
        Dim g As System.Drawing.Graphics
        g = System.Drawing.Graphics.FromImage(image)
        g.Clear(System.Drawing.Color.White)
        Dim f As New Font("Arial", 15, FontStyle.Regular)
        Dim b As New SolidBrush(Color.Red)
        g.DrawString(checkCode, f, b, 0, 0)
        Dim ms As New System.IO.MemoryStream
        image.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
        ' The response is cleared so that only the JPEG bytes are sent. The drawing objects are
        ' disposed only after the bytes are written.
        HttpContext.Current.Response.ClearContent()
        HttpContext.Current.Response.ContentType = "image/Jpeg"
        HttpContext.Current.Response.BinaryWrite(ms.ToArray)
        g.Dispose()
        f.Dispose()
        b.Dispose()
        ms.Dispose()
        image.Dispose()
    End Sub
End Class
