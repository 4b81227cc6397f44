' Stand-in for the SMS gateway that UserAuthMobile posts to (appSetting SmsGateway). It listens on
' 127.0.0.1, takes the same GBK form post (uid, pwd, mobile, content), appends each message as one
' line (date, mobile, content) to the log file instead of sending it, and answers "100" (sent) as
' the gateway does; "101" without uid/pwd and "108" without mobile/content.
'   dotnet SmsGateway.dll --port 8025 --log sms.log
Module Program
    Sub Main(ByVal args As String())
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim Gbk As Encoding = Encoding.GetEncoding("GBK")
        Dim Port As String = "8025"
        Dim LogFile As String = "sms.log"
        For i As Integer = 0 To args.Length - 2
            If args(i) = "--port" Then Port = args(i + 1)
            If args(i) = "--log" Then LogFile = args(i + 1)
        Next
        Dim Listener As New HttpListener()
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Console.WriteLine("SMS gateway stand-in on http://127.0.0.1:" & Port & "/, log " & LogFile)
        Do
            Dim Context As HttpListenerContext = Listener.GetContext()
            Dim Body As String
            Using Reader As New StreamReader(Context.Request.InputStream, Gbk)
                Body = Reader.ReadToEnd()
            End Using
            Dim Form As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(Body, Gbk)
            Dim Reply As String = "100"
            If Form("uid") = "" OrElse Form("pwd") = "" Then
                Reply = "101"
            ElseIf Form("mobile") = "" OrElse Form("content") = "" Then
                Reply = "108"
            Else
                File.AppendAllText(LogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & Form("mobile") & vbTab & Form("content").Replace(vbCr, " ").Replace(vbLf, " ") & vbLf)
            End If
            Dim Data As Byte() = Encoding.ASCII.GetBytes(Reply)
            Context.Response.ContentType = "text/plain"
            Context.Response.OutputStream.Write(Data, 0, Data.Length)
            Context.Response.Close()
        Loop
    End Sub
End Module
