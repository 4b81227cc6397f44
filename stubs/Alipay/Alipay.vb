' Stand-in for the Alipay payment gateway's .NET wrappers (a billing service that is not rebuilt here):
' AlipayBase (member top-ups: UserRecharge, AlipayNotify, UserAlipayNotify) and
' VelroLor.Comm.AlipayClass (shop product orders: ProductOrder, notify_url).
' Requests are built and signed for real (MD5 of the sorted "k=v&..." string plus the key, lower-case
' hex, in the given charset) and point at the gateway; nothing is sent over the network. The gateway
' can't be asked whether a notification is genuine, so every notification answers unverified
' (ResponseTxt "false"): only a test's own call to AlipayFunction.TestResponseTxt changes that.

Namespace Global

    Friend Module AlipaySign
        Friend Const Gateway As String = "https://mapi.alipay.com/gateway.do"

        ' 名称与值配对，去掉空值和 sign、sign_type，按参数名排序
        Friend Function Params(ByVal Names As String, ByVal Values() As String) As List(Of KeyValuePair(Of String, String))
            Return SortedParams(Names.Split(","c).Select(Function(n, i) New KeyValuePair(Of String, String)(n, Values(i))))
        End Function

        Friend Function SortedParams(ByVal Pairs As IEnumerable(Of KeyValuePair(Of String, String))) As List(Of KeyValuePair(Of String, String))
            Dim List As List(Of KeyValuePair(Of String, String)) = Pairs.Where(Function(p) p.Value <> "" AndAlso p.Key <> "sign" AndAlso p.Key <> "sign_type").ToList()
            List.Sort(Function(a, b) String.CompareOrdinal(a.Key, b.Key))
            Return List
        End Function

        Friend Function LinkString(ByVal Pairs As List(Of KeyValuePair(Of String, String))) As String
            Return String.Join("&", Pairs.Select(Function(p) p.Key & "=" & p.Value))
        End Function

        Friend Function Sign(ByVal PreSignStr As String, ByVal Key As String, ByVal InputCharset As String) As String
            Dim Hash() As Byte = Security.Cryptography.MD5.Create().ComputeHash(Encoding.GetEncoding(InputCharset).GetBytes(PreSignStr & Key))
            Return String.Concat(Hash.Select(Function(b) b.ToString("x2")))
        End Function

        ' 请求参数加上 sign 与 sign_type
        Friend Function Signed(ByVal Pairs As List(Of KeyValuePair(Of String, String)), ByVal Key As String, ByVal InputCharset As String, ByVal SignType As String) As List(Of KeyValuePair(Of String, String))
            Dim List As New List(Of KeyValuePair(Of String, String))(Pairs)
            List.Add(New KeyValuePair(Of String, String)("sign", Sign(LinkString(Pairs), Key, InputCharset)))
            List.Add(New KeyValuePair(Of String, String)("sign_type", SignType))
            Return List
        End Function
    End Module

End Namespace

Namespace Global.AlipayBase

    Public Class AlipayFunction
        ' The gateway's reply to every notification check. Only a test sets it; nothing in the site does.
        Public Shared Property TestResponseTxt As String = "false"

        Public Shared Function Create_linkstring(ByVal Params As ArrayList) As String
            Return String.Join("&", Params.ToArray())
        End Function

        Public Shared Sub log_result(ByVal sPath As String, ByVal sWord As String)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sPath))
            IO.File.WriteAllText(sPath, sWord)
        End Sub
    End Class

    ' 即时到账（create_direct_pay_by_user）
    Public Class AlipayService
        Private Url As String

        Public Sub New(ByVal partner As String, ByVal seller_email As String, ByVal return_url As String, ByVal notify_url As String, ByVal show_url As String, ByVal out_trade_no As String, ByVal subject As String, ByVal body As String, ByVal total_fee As String, ByVal paymethod As String, ByVal defaultbank As String, ByVal encrypt_key As String, ByVal exter_invoke_ip As String, ByVal extra_common_param As String, ByVal buyer_email As String, ByVal royalty_type As String, ByVal royalty_parameters As String, ByVal it_b_pay As String, ByVal key As String, ByVal input_charset As String, ByVal sign_type As String)
            Dim Pairs As List(Of KeyValuePair(Of String, String)) = Params("service,payment_type,partner,seller_email,return_url,notify_url,show_url,out_trade_no,subject,body,total_fee,paymethod,defaultbank,encrypt_key,exter_invoke_ip,extra_common_param,buyer_email,royalty_type,royalty_parameters,it_b_pay,_input_charset", _
                {"create_direct_pay_by_user", "1", partner, seller_email, return_url, notify_url, show_url, out_trade_no, subject, body, total_fee, paymethod, defaultbank, encrypt_key, exter_invoke_ip, extra_common_param, buyer_email, royalty_type, royalty_parameters, it_b_pay, input_charset})
            Dim Enc As Encoding = Encoding.GetEncoding(input_charset)
            Url = Gateway & "?" & String.Join("&", Signed(Pairs, key, input_charset, sign_type).Select(Function(p) p.Key & "=" & HttpUtility.UrlEncode(p.Value, Enc)))
        End Sub

        Public Function Create_url() As String
            Return Url
        End Function
    End Class

    Public Class AlipayNotify
        Public ReadOnly ResponseTxt As String = AlipayFunction.TestResponseTxt
        Public ReadOnly Mysign As String

        ''' <summary>
        ''' notify_id, partner, sign_type and transport go unused in this stub; the Alipay class
        ''' sends notify_id and partner to the gateway, over the given transport, to learn whether
        ''' the notification is genuine.
        ''' </summary>
        Public Sub New(ByVal Params As ArrayList, ByVal notify_id As String, ByVal partner As String, ByVal key As String, ByVal input_charset As String, ByVal sign_type As String, ByVal transport As String)
            Dim Pairs As List(Of KeyValuePair(Of String, String)) = SortedParams(Params.Cast(Of String)().Select(Function(s) New KeyValuePair(Of String, String)(s.Split("="c)(0), s.Substring(s.IndexOf("="c) + 1))))
            Mysign = Sign(LinkString(Pairs), key, input_charset)
        End Sub
    End Class

End Namespace

Namespace Global.VelroLor.Comm.AlipayClass

    ' 担保交易（trade_create_by_buyer）
    Public Class AlipayService
        Private Pairs As List(Of KeyValuePair(Of String, String))
        Private Charset As String

        Public Sub New(ByVal partner As String, ByVal seller_email As String, ByVal return_url As String, ByVal notify_url As String, ByVal show_url As String, ByVal out_trade_no As String, ByVal subject As String, ByVal body As String, ByVal price As String, ByVal logistics_fee As String, ByVal logistics_type As String, ByVal logistics_payment As String, ByVal quantity As String, ByVal receive_name As String, ByVal receive_address As String, ByVal receive_zip As String, ByVal receive_phone As String, ByVal receive_mobile As String, ByVal logistics_fee_1 As String, ByVal logistics_type_1 As String, ByVal logistics_payment_1 As String, ByVal logistics_fee_2 As String, ByVal logistics_type_2 As String, ByVal logistics_payment_2 As String, ByVal buyer_email As String, ByVal discount As String, ByVal key As String, ByVal input_charset As String, ByVal sign_type As String)
            Pairs = Signed(Params("service,payment_type,partner,seller_email,return_url,notify_url,show_url,out_trade_no,subject,body,price,logistics_fee,logistics_type,logistics_payment,quantity,receive_name,receive_address,receive_zip,receive_phone,receive_mobile,logistics_fee_1,logistics_type_1,logistics_payment_1,logistics_fee_2,logistics_type_2,logistics_payment_2,buyer_email,discount,_input_charset", _
                {"trade_create_by_buyer", "1", partner, seller_email, return_url, notify_url, show_url, out_trade_no, subject, body, price, logistics_fee, logistics_type, logistics_payment, quantity, receive_name, receive_address, receive_zip, receive_phone, receive_mobile, logistics_fee_1, logistics_type_1, logistics_payment_1, logistics_fee_2, logistics_type_2, logistics_payment_2, buyer_email, discount, input_charset}), key, input_charset, sign_type)
            Charset = input_charset
        End Sub

        ' 自动提交到网关的表单
        Public Function Build_Form() As String
            Dim Html As New StringBuilder("<form id=""alipaysubmit"" name=""alipaysubmit"" action=""" & Gateway & "?_input_charset=" & Charset & """ method=""post"">")
            For Each p As KeyValuePair(Of String, String) In Pairs
                Html.Append("<input type=""hidden"" name=""" & p.Key & """ value=""" & HttpUtility.HtmlAttributeEncode(p.Value) & """ />")
            Next
            Html.Append("<input type=""submit"" value=""支付宝确认付款"" /></form><script>document.forms['alipaysubmit'].submit();</script>")
            Return Html.ToString()
        End Function
    End Class

    Public Class AlipayNotify
        Public ReadOnly ResponseTxt As String = AlipayBase.AlipayFunction.TestResponseTxt
        Public ReadOnly Mysign As String
        Public ReadOnly PreSignStr As String

        ''' <summary>
        ''' As in the other AlipayNotify, notify_id, partner, sign_type and transport are ignored
        ''' here, where the Alipay class uses them for its gateway check.
        ''' </summary>
        Public Sub New(ByVal Params As SortedDictionary(Of String, String), ByVal notify_id As String, ByVal partner As String, ByVal key As String, ByVal input_charset As String, ByVal sign_type As String, ByVal transport As String)
            PreSignStr = LinkString(SortedParams(Params))
            Mysign = Sign(PreSignStr, key, input_charset)
        End Sub
    End Class

End Namespace
