Imports System.Web
Imports System.Web.UI.Page
Imports System.Web.HttpContext
Imports System.Drawing.Imaging
Imports System.Configuration

''' <summary>
''' Shows the order form for one product or, when act=save, checks the posted order, saves it and
''' then writes either a payment form or a redirect script.
''' </summary>
Public Class _Company_ProductOrder
    Inherits System.Web.UI.Page
    Dim Dt As DataTable
    Dim UserDt As DataTable
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim RefURL As String
        Dim Errstr As String
        Dim Contentstr As String
        Dim Mystr() As String
        Dim tContent As String
        Dim tTemplate As VelroLor.Comm.Template

        Dim ProId As Int32
        ' Val turns a missing or non-numeric ID into 0, which matches no product, so the request
        ' ends with the not-found message.
        ProId = Val(Request.QueryString("ID"))

        Dim ComID As Integer
        Dim LoginId As Integer
        Dim rs As String, rs2 As String
        Dim CpName As String, LogisticsType As String, Add As String, Tel As String, Mobile As String, Text As String, PostZipCode As String
        Dim Price As Single, Freight As Single, Count As Single, Quantity As Short
        Dim UserOrder As Int32

        ' The script passed to CheckLogin sends the visitor to login.aspx with a link back to this
        ' page that keeps the product id.
        VelroLor.Comm.YTGlobal.CheckLogin(("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & VelroLor.Comm.YTGlobal.PageLink("Company/ProductOrder.aspx?Id=" & ProId) & "'</script>"))
        LoginId = Val(Session(ConfigurationManager.AppSettings("CacheName") + "_UserID"))
        ' Only products whose owning user row has U_ComMark=2 are found; the joined row supplies
        ' both product fields (P_) and the seller's settings (U_), and Dt holds it for the rest of
        ' the request.
        Dt = VelroLor.Data.DbHelper.ExecuteDataset("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] INNER JOIN [" & ConfigurationManager.AppSettings("TablePrefix") & "User] ON U_ID=P_ComId Where U_ComMark=2 And P_ID=" & ProId).Tables(0)
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Dt = Nothing
            VelroLor.Comm.ComInfo.Clear()
            Response.Write("产品不存在或已被删除！")
            Exit Sub
        Else
            ComID = Dt.Rows(0)("P_ComID")
            ' U_ComProductOrderOpen decides the flow below: 0 rejects ordering, 1 saves the order
            ' and shows a confirmation, 2 saves it and writes the Alipay form.
            UserOrder = Dt.Rows(0)("U_ComProductOrderOpen")
            If ComID = LoginId Then
                Dt.Dispose()
                Dt = Nothing
                VelroLor.Comm.ComInfo.Clear()
                Response.Write("您不能订购自己的产品。")
                Exit Sub
            Else
                ' Site settings can lower the seller's choice. Seller 2 with webset(57)="0"
                ' becomes 0 if webset(56)="0" or 1 if it is "1". Seller 1 becomes 0 when
                ' webset(56)="0". In every other case the value stays as it is.
                If UserOrder = 2 Then
                    If CType(VelroLor.Comm.YTGlobal.GetCache("webset"), Array)(57) = "0" Then
                        If CType(VelroLor.Comm.YTGlobal.GetCache("webset"), Array)(56) = "0" Then
                            UserOrder = 0
                        ElseIf CType(VelroLor.Comm.YTGlobal.GetCache("webset"), Array)(56) = "1" Then
                            UserOrder = 1
                        End If
                    End If
                ElseIf UserOrder = 1 Then
                    If CType(VelroLor.Comm.YTGlobal.GetCache("webset"), Array)(56) = "0" Then
                        UserOrder = 0
                    End If
                End If
                If UserOrder = 0 Then
                    Dt.Dispose()
                    Dt = Nothing
                    VelroLor.Comm.ComInfo.Clear()
                    Response.Write("此商家的产品不支持在线订购。")
                    Exit Sub
                End If
            End If
        End If
        ' Only "save" handles a submission; any other or missing act value falls to the form
        ' display branch.
        Select Case LCase(VelroLor.Comm.YTGlobal.ReplaceTitle(Request.QueryString("act")))
            Case "save"
                Quantity = Val(Request.Form("quantity"))
                CpName = Dt.Rows(0)("P_Name").ToString
                Dim UPartner As String
                UPartner = Dt.Rows(0)("U_AlipayPartner").ToString
                Dim UKey As String
                UKey = Dt.Rows(0)("U_AlipayKey").ToString
                Dim UEmail As String
                UEmail = Dt.Rows(0)("U_AlipayEmail").ToString
                Dim EMS As Integer              '邮政EMS
                EMS = Dt.Rows(0)("P_Ems")
                Dim EmsAdd As Integer           '邮政EMS续件
                EmsAdd = Dt.Rows(0)("P_EmsAdd")
                Dim KuaiDi As Integer           '快递
                KuaiDi = Dt.Rows(0)("P_KuaiDi")
                Dim KuaiDiAdd As Integer        '快递续件
                KuaiDiAdd = Dt.Rows(0)("P_KuaiDiAdd")
                Dim PingYou As Integer          '平邮
                PingYou = Dt.Rows(0)("P_PingYou")
                Dim PingYouAdd As Integer       '平邮续件
                PingYouAdd = Dt.Rows(0)("P_PingYouAdd")
                Price = Dt.Rows(0)("P_Price")
                ' Every field the save branch needs has been copied into locals, so the table is
                ' released before the posted input is checked.
                Dt.Dispose()
                Dt = Nothing
                VelroLor.Comm.ComInfo.Clear()

                rs = VelroLor.Comm.YTGlobal.ReplaceTitle(Request.Form("realname"))
                rs2 = VelroLor.Comm.YTGlobal.ReplaceTitle(Request.Form("tel"))
                Mobile = VelroLor.Comm.YTGlobal.ReplaceTitle(Request.Form("mobile"))
                Text = VelroLor.Comm.YTGlobal.ReplaceText(Request.Form("text"))
                PostZipCode = VelroLor.Comm.YTGlobal.ReplaceText(Request.Form("zip"))
                Add = Left(VelroLor.Comm.YTGlobal.ReplaceTitle(Request.Form("add")), 100)
                ' When the product has no EMS, express or surface fees at all, express (快递) is
                ' used and the posted choice is ignored.
                If EMS + KuaiDi + PingYou = 0 Then
                    LogisticsType = "快递"
                Else
                    ' UCase lets "ems" match "EMS"; the Chinese values are unaffected.
                    LogisticsType = UCase(VelroLor.Comm.YTGlobal.ReplaceTitle(Request.Form("LogisticsType")))
                End If
                ' Only the three known delivery types pass, so the Select Case below always finds
                ' a freight branch.
                If LogisticsType = "EMS" Or LogisticsType = "快递" Or LogisticsType = "平邮" Then
                Else
                    Response.Write("物流类型错误。")
                    Exit Sub
                End If
                ' Quantity is a Short taken through Val, so blank or non-numeric input gives 0 and
                ' is rejected here along with negative values.
                If Quantity < 1 Then
                    Response.Write("请填写数量。")
                    Exit Sub
                End If
                If rs = "" Then
                    Response.Write("请填写联系人。")
                    Exit Sub
                End If
                If Add = "" Then
                    Response.Write("请填写收货地址。")
                    Exit Sub
                End If
                If PostZipCode = "" Then
                    Response.Write("请填写邮政编码。")
                    Exit Sub
                End If
                ' Phone and mobile are checked against the "tel" and "mobile" patterns of ReTest;
                ' the other text fields only need to be non-empty.
                If Not VelroLor.Comm.YTGlobal.ReTest(rs2, "tel") Then
                    Response.Write("电话号码不合法。")
                    Exit Sub
                End If
                If Not VelroLor.Comm.YTGlobal.ReTest(Mobile, "mobile") Then
                    Response.Write("手机号码不合法。")
                    Exit Sub
                End If

                ' The total is the item price times the quantity, plus freight made of the
                ' first-item fee and the extra-item fee for each further unit. Example: Price 20,
                ' Quantity 3, EMS 15, EmsAdd 5 gives Freight 15+5*2=25 and Count 60+25=85.
                Count = Price * Quantity
                Select Case LogisticsType
                    Case "EMS"
                        Freight = EMS + EmsAdd * (Quantity - 1)
                    Case "快递"
                        Freight = KuaiDi + KuaiDiAdd * (Quantity - 1)
                    Case "平邮"
                        Freight = PingYou + PingYouAdd * (Quantity - 1)
                End Select
                Count = Count + Freight
                ' The product's order counter goes up by the quantity ordered, not by one, and
                ' this runs before the order row is inserted.
                VelroLor.Data.DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Set P_CountOrder=P_CountOrder+" & Quantity & " Where P_ID=" & ProId)
                ' O_TradeStatus stores UserOrder, which at this point can only be 1 or 2, so the
                ' saved order shows which of the two flows created it.
                VelroLor.Data.DbHelper.ExecuteNonQuery(ProId, "Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder] (O_UserID,O_PID,O_ComID,O_Quantity,O_RealName,O_Tel,O_Mobile,O_Text,O_Add,O_Price,O_Count,O_LogisticsType,O_TradeStatus,O_zip) values (" & LoginId & "," & ProId & "," & ComID & "," & Quantity & ",'" & rs & "','" & rs2 & "','" & Mobile & "','" & Text & "','" & Add & "'," & Price & "," & Count & ",'" & LogisticsType & "','" & UserOrder & "','" & PostZipCode & "')")

                If UserOrder = 2 Then
                    '支付宝
                    Dim Alipay As VelroLor.Comm.AlipayClass.AlipayService
                    ' Built with the seller's own partner id, email and key. The order number is
                    ' the product id padded to nine digits, so 42 becomes "000000042". Delivery is
                    ' mapped to EMS, EXPRESS or POST, and the fee payer is BUYER_PAY when freight
                    ' is above zero and SELLER_PAY otherwise.
                    Alipay = New VelroLor.Comm.AlipayClass.AlipayService(UPartner, UEmail, "http://" & ConfigurationManager.AppSettings("Domain") & ConfigurationManager.AppSettings("WebPath") & "UserCenter/UserProductOrder.aspx", "http://" & ConfigurationManager.AppSettings("Domain") & ConfigurationManager.AppSettings("WebPath") & "notify_url.aspx", "http://" & ConfigurationManager.AppSettings("Domain") & ConfigurationManager.AppSettings("WebPath"), Format(ProId, "000000000"), CpName, Text, Price, Freight, IIf(LogisticsType = "EMS", "EMS", IIf(LogisticsType = "快递", "EXPRESS", "POST")), IIf(Freight > 0, "BUYER_PAY", "SELLER_PAY"), CStr(Quantity), rs, Add, PostZipCode, rs2, Mobile, "", "", "", "", "", "", "", "", UKey, "gbk", "MD5")
                    Response.Write(Alipay.Build_Form())
                Else
                    ' Orders without online payment end with an alert script that moves the
                    ' visitor to the user centre order list.
                    Response.Write("<script>alert('恭喜您预订成功，请到会员中心" & Chr(-24144) & "订单管理" & Chr(-24143) & "查看订单详情！');location='" & "http://" & ConfigurationManager.AppSettings("Domain") & ConfigurationManager.AppSettings("WebPath") & VelroLor.Comm.YTGlobal.PageLink("UserCenter/UserProductOrder.aspx") & "'</script>")
                End If
                Exit Sub

            Case Else
                ' The display branch loads the seller's ProductOrder template through ComInfo; a
                ' non-empty Errstr shows the error and stops the response.
                VelroLor.Comm.ComInfo.ComID = Dt.Rows(0)("P_ComID")
                VelroLor.Comm.ComInfo.LoadTemplate("ProductOrder")
                If VelroLor.Comm.ComInfo.Errstr <> "" Then
                    Dt.Dispose()
                    Dt = Nothing
                    Errstr = VelroLor.Comm.ComInfo.Errstr
                    VelroLor.Comm.ComInfo.Clear()
                    VelroLor.Comm.YTGlobal.ShowErr(Errstr)
                    Response.End()
                End If
                ' The template is split on "∮": parts 0 to 2 feed Head, and part 3 is the page
                ' body. CpName and Add are reused here to hold template text.
                Mystr = Split(VelroLor.Comm.ComInfo.TemplateText, "∮")
                RefURL = Mystr(0)
                Contentstr = Mystr(1)
                CpName = Mystr(2)
                Add = Mystr(3)
                Mystr = Nothing
                tTemplate = New VelroLor.Comm.Template
                ' Other gives template labels access to the joined product and seller row through
                ' OtherLabel.
                tTemplate.OtherLabelObject = New Other
                tTemplate.OtherLabelObject.Dt = Dt
                ' Only the page field is cleared here; Other still holds the same table, and the
                ' two ShowTemplate calls below read it.
                Dt.Dispose()
                Dt = Nothing
                Response.Write(tTemplate.ShowTemplate("", VelroLor.Comm.YTGlobal.Head(tTemplate, RefURL, Contentstr, CpName)))
                ' Head and body are rendered by separate ShowTemplate calls and written in order.
                Response.Write(tTemplate.ShowTemplate("", Add))
                tTemplate.OtherLabelObject.Dt.Dispose()
                tTemplate.OtherLabelObject.Dt = Nothing
                tTemplate.OtherLabelObject = Nothing
                tTemplate = Nothing
                VelroLor.Comm.ComInfo.Clear()
        End Select

    End Sub
    Public Class Other
        Public Dt As DataTable
        ''' <summary>
        ''' For label "getdata" with a column name, returns that column of the first row, so
        ''' A="P_Name" yields the product name. An unknown column yields a message that contains the
        ''' name, and any other label is returned unchanged.
        ''' </summary>
        Public Function OtherLabel(ByVal L As String, ByVal A As String) As String
            OtherLabel = ""
            If L = "getdata" And A <> "" Then
                If Dt.Columns.Contains(A) Then
                    OtherLabel = Dt.Rows(0)(A).ToString()
                Else
                    OtherLabel = "未找到字段" & Chr(-24144) & A & Chr(-24143)
                End If
            Else
                OtherLabel = L
            End If
        End Function
    End Class
End Class
