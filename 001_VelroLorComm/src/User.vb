Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Text
Imports System.Configuration

''' <summary>
''' Counts users, logs members in against the user table and logs them out, optionally across
''' several domains. UserLogin cleans the inputs and hashes the password with YTGlobal.MD5. It then
''' finds the account by user name, or by e-mail when the registration settings allow it. For an
''' account marked 1 it sets cookies and a session user ID, records the login IP and time, and hands
''' a jslogin.aspx URL to CityLogin. CityLogin writes a page that loads that URL from every
''' configured domain before running the caller's script. OutLogin clears the cookie and session and
''' reuses CityLogin with a logout action.
''' </summary>
Public Class User
    ''' <summary>
    ''' The default Mark of -1 counts every user; any value of 0 or more counts only rows with that
    ''' U_Mark, so Count(1) counts rows marked 1.
    ''' </summary>
    Public Shared Function Count(Optional ByVal Mark As Int16 = -1) As Integer
        Dim sSql As String = "Select Count(U_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "User]"
        If Mark > -1 Then
            sSql &= " Where U_Mark=" & Mark
        End If
        Return Convert.ToInt32(VelroLor.Data.DbHelper.ExecuteScalar(CommandType.Text, sSql))
    End Function
    ''' <summary>
    ''' When r is False, each failure alert is written to the response and the request is ended;
    ''' when r is True, the alert script is returned for the caller to output. Success always
    ''' returns an empty string.
    ''' </summary>
    Public Shared Function UserLogin(ByVal UserName As String, ByVal UserPass As String, ByVal PageUrl As String, Optional ByVal r As Boolean = False) As Object
        Dim LoginBack As String = "",isError As String = "",sSql As String,uPass As String
        Dim rs As DataTable
        UserName = YTGlobal.ReplaceTitle(UserName)
        UserPass = YTGlobal.ReplaceTitle(UserPass)
        ' Both values pass through ReplaceTitle first, so input that this call reduces to empty is
        ' also rejected here.
        If UserName = "" OrElse UserPass = "" Then
            LoginBack = "<script>alert('请填写用户名和密码！');history.back();</script>"
            If r = False Then
                HttpContext.Current.Response.Write(LoginBack)
                HttpContext.Current.Response.End()
            Else
                Return LoginBack
            End If
        End If
         uPass = YTGlobal.MD5(UserPass, 16)
        sSql = "Select U_LoginIp,U_LoginDate,U_ID,U_Mark,U_UserName From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_UserPass='" & uPass & "'"
        ' When the fourth item of the cached "userreg" settings is "1" and ReTest accepts the
        ' input as an e-mail, the row is matched on U_Email; in every other case it is matched on
        ' U_UserName.
        If YTGlobal.GetCache("userreg")(3) = "1" Then
            If YTGlobal.ReTest(UserName, "email") Then
                sSql &= " And U_Email='" & Replace(UserName, "'", "''") & "'"
            Else
                sSql &= " And U_UserName='" & Replace(UserName, "'", "''") & "'"
            End If
        Else
            sSql &= " And U_UserName='" & Replace(UserName, "'", "''") & "'"
        End If
        rs = VelroLor.Data.DbHelper.ExecuteDataset(CommandType.Text, sSql).Tables(0)
        ' One message covers both an unknown name and a wrong password.
        If rs.Rows.Count = 0 Then
            rs.Clear()
            If r = False Then
                HttpContext.Current.Response.Write("<script>alert('用户名或密码错误！');history.back();</script>")
                HttpContext.Current.Response.End()
            Else
                Return "<script>alert('用户名或密码错误！');history.back();</script>"
            End If
        End If
        ' Only the first matching row is read, and only U_Mark 1 may log in; 0 and every other
        ' value each get their own alert and leave cookies and session unset.
        If rs.Rows(0)("U_Mark") = 1 Then
            ' The u parameter is a 32-length MD5 over the user name, the password hash and the
            ' CacheName setting.
            isError = "jslogin.aspx?act=logo&un=" & rs.Rows(0)("U_UserName") & "&up=" & uPass & "&u=" & YTGlobal.MD5(rs.Rows(0)("U_UserName") & uPass & ConfigurationManager.AppSettings("CacheName"), 32)
            HttpContext.Current.Response.Cookies(ConfigurationManager.AppSettings("CacheName"))("LoginIp") = rs.Rows(0)("U_LoginIp").ToString
            HttpContext.Current.Response.Cookies(ConfigurationManager.AppSettings("CacheName"))("LoginDate") = rs.Rows(0)("U_LoginDate").ToString
            HttpContext.Current.Response.Cookies(ConfigurationManager.AppSettings("CacheName"))("UserName") = HttpContext.Current.Server.UrlEncode(rs.Rows(0)("U_UserName").ToString)
            HttpContext.Current.Response.Cookies(ConfigurationManager.AppSettings("CacheName"))("UserPass") = uPass
            ' The UPDATE below reads the user ID back from this session key, so it must be stored
            ' first.
            HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "_UserID") = rs.Rows(0)("U_ID").ToString
        ElseIf rs.Rows(0)("U_Mark") = 0 Then
            LoginBack = "<script>alert('帐户未审核,请与管理员联系！');history.back();</script>"
        Else
            LoginBack = "<script>alert('帐户已锁定,请与管理员联系！');history.back();</script>"
        End If
        rs.Clear()
        If LoginBack = "" Then
            ' This runs only for U_Mark 1, so the session ID read here is always set.
            VelroLor.Data.DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_LoginIp='" & YTGlobal.getIP & "',U_LoginDate='" & Now() & "' Where U_ID=" & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
            ' With r True, CityLogin is skipped, but the cookies and session stay set.
            If r = False Then
                CityLogin(PageUrl, isError)
            End If
        Else
            If r Then
                Return LoginBack
            Else
                HttpContext.Current.Response.Write(LoginBack)
                HttpContext.Current.Response.End()
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' P is JavaScript that runs after all remote login scripts; LoginUrl is appended to WebPath on
    ''' each domain.
    ''' </summary>
    Public Shared Sub CityLogin(ByVal P As String, ByVal LoginUrl As String)
        Dim s_str As New StringBuilder, rs As Object
        ' Item 44 of "webset" enables the cross-domain step; otherwise s_str stays empty and only
        ' P is written.
        If YTGlobal.GetCache("webset")(44) = "1" Then
            rs = VelroLor.Data.DbHelper.ExecuteReader(CommandType.Text, "Select c_domain From [" & ConfigurationManager.AppSettings("TablePrefix") & "City] Where c_domain<>'' And Not c_domain Like '%." & ConfigurationManager.AppSettings("Domain") & "' Order By C_ID")
            If rs.HasRows Then
                While rs.Read
                    s_str.Append(rs(0)).Append(",")
                End While
            End If
            rs.Close()
            ' Every domain was followed by a comma, so the split leaves a trailing empty element;
            ' UBound(UrlA) > 0 therefore means at least one domain was found.
            Dim UrlA As String() = Split(LCase(s_str.ToString), ",")
            s_str.Remove(0, s_str.Length)
            ' Item 52 holds one host per line. Any city domain that contains one of these hosts as
            ' a substring is blanked, so the entry "abc.com" blanks "shop.abc.com".
            Dim isbank As String() = Split(LCase(YTGlobal.GetCache("webset")(52)), vbCrLf)
            Dim sc, se, ss As Integer
            If UBound(UrlA) > 0 AndAlso UBound(isbank) >= 0 Then
                For sc = 0 To UBound(isbank)
                    If isbank(sc) <> "" Then
                        For se = 0 To UBound(UrlA)
                            If InStr(UrlA(se), isbank(sc)) > 0 Then UrlA(se) = ""
                        Next
                    End If
                Next
            End If
            Dim url As String = ConfigurationManager.AppSettings("WebPath") & LoginUrl & "'"
            For ss = 0 To UBound(UrlA)
                If UrlA(ss) <> "" Then s_str.Append(",'http://").Append(UrlA(ss)).Append(url)
            Next
            UrlA = Nothing
            ' Listed hosts are added as targets themselves unless they end in "." plus Domain.
            For ss = 0 To UBound(isbank)
                If Not isbank(ss) = "" And Not isbank(ss).EndsWith("." & ConfigurationManager.AppSettings("Domain")) Then
                    s_str.Append(",'http://").Append(isbank(ss)).Append(url)
                End If
            Next
            isbank = Nothing
            ' The main Domain is appended only if its text appears nowhere in the list yet.
            If InStr(s_str.ToString, ConfigurationManager.AppSettings("Domain")) = 0 Then
                s_str.Append(",'http://").Append(ConfigurationManager.AppSettings("Domain")).Append(url)
            End If
        End If
        If s_str.ToString <> "" Then
            HttpContext.Current.Response.Write(YTGlobal.Head(Nothing, "", "", ""))
            ' Mid drops the leading comma. The script takes URLs from the end of JsLogin, so the
            ' main domain, appended last, is used first; once the array is empty, P runs.
            HttpContext.Current.Response.Write("<script type=""text/javascript"" src=""" & ConfigurationManager.AppSettings("WebPath") & "js/jquery.js""></script></head><body>" & vbCr & _
            "<div style=""width:200px; margin:0 auto; height:100%""><img src=""" & ConfigurationManager.AppSettings("WebPath") & "Images/loading.gif"" /></div>" & vbCr & _
            "<script language=""javascript"">" & vbCr & _
            "var JsLogin = new Array(" & Mid(s_str.ToString, 2) & ");" & vbCr & _
            "function include_js(){" & vbCr & _
            "if(JsLogin.length>0){" & vbCr & _
            "var js=$('<'+'script type=""text/javascript"" src=""'+JsLogin[JsLogin.length-1]+'""></script'+'>').appendTo(""body"");" & vbCr & _
            "JsLogin.length = JsLogin.length-1;" & vbCr & _
            "$(js).load=include_js();}else{" & P & "}}" & vbCr & _
            "include_js();" & vbCr & _
            "</script></body></html>")
        Else
            ' With no targets, P runs inside a plain script tag.
            HttpContext.Current.Response.Write("<script>" & P & "</script>")
        End If
        s_str = Nothing
    End Sub
    ''' <summary>
    ''' PageLink(P) becomes a location redirect that CityLogin runs after the logout scripts.
    ''' </summary>
    Public Shared Sub OutLogin(Optional ByVal P As String = "index.aspx")
        HttpContext.Current.Response.Cookies(ConfigurationManager.AppSettings("CacheName")).Value = ""
        HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "_UserID") = ""
        CityLogin("location='" & YTGlobal.PageLink(P) & "';", "jslogin.aspx?act=out")
    End Sub

End Class
