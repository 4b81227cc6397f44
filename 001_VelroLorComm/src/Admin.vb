Imports System.Web
Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Configuration
Imports VelroLor.Data

''' <summary>
''' Keeps a cached copy of the Ad table and looks up a U_ID for a domain from it. The copy holds
''' rows whose A_StopDate is today or later, ordered by stop date and ID. Edit changes only this
''' cached copy, so its changes last until ClearCache drops it and the next GetCache call reloads
''' from the database.
''' </summary>
Public Class Ad
    '得到二级域名所属企业ID
    Public Shared Function GetId(ByVal Domain As String) As Integer
        ' Stays 0 when no cached row carries this domain, so callers get 0 for an unknown domain.
        Dim UserID As Integer = 0

        Dim dt As DataTable = GetCache()

        ' When several cached rows share the same domain, only the first in A_StopDate, A_ID order
        ' is used.
        Dim drs() As DataRow = dt.Select("U_ComDomain='" & Domain & "'")

        If drs.Length > 0 Then
            UserID = drs(0)("U_ID")
        End If

        dt.Dispose()

        Return UserID
    End Function

    '读取缓存
    Public Shared Function GetCache() As DataTable
        ' The table is loaded once per cache lifetime and the date filter is applied only at load
        ' time. A row whose stop date passes while it is cached stays visible until ClearCache
        ' runs.
        If HttpContext.Current.Cache("Ad") Is Nothing Then
            HttpContext.Current.Cache("Ad") = Data.DbHelper.ExecuteDataset("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "Ad] Where A_StopDate>='" & Date.Today & "' Order By A_StopDate,A_ID").Tables(0)
        End If

        Return HttpContext.Current.Cache("Ad")
    End Function

    '清除缓存
    Public Shared Sub ClearCache()
        ' After removal, the next GetCache call queries the database again.
        HttpContext.Current.Cache.Remove("Ad")
    End Sub

    ''' <summary>
    ''' Brings one user's domain into the cached table. An empty Domain removes that user's row. A
    ''' non-empty Domain updates the row, or adds a new row with only U_ID and U_ComDomain set.
    ''' Nothing here is written to the database.
    ''' </summary>
    Public Shared Sub Edit(ByVal UserID As Integer, ByVal Domain As String)
        Dim dt As DataTable = GetCache()
        Dim drs() As DataRow = dt.Select("U_ID=" & UserID)
        If drs.Length > 0 Then
            If Domain = "" Then
                ' Delete followed by AcceptChanges takes the row out of the table outright, so
                ' later Select calls in GetId no longer see it.
                drs(0).Delete()
                dt.AcceptChanges()
            Else
                drs(0)("U_ComDomain") = Domain
            End If
        Else
            If Domain = "" Then
                ' Nothing needs removing when the user has no cached row and the domain is empty,
                ' so the cache entry is not reassigned.
                dt.Dispose()
                Exit Sub
            Else
                Dim dr As DataRow = dt.NewRow
                dr("U_ID") = UserID
                dr("U_ComDomain") = Domain
                dt.Rows.Add(dr)
                dr = Nothing
            End If
        End If

        ' Stores the table back under the same key, which also re-adds it if the entry was evicted
        ' after GetCache returned it.
        HttpContext.Current.Cache("Ad") = dt

        dt.Dispose()
    End Sub
End Class

Public Class Admin
    ''' <summary>
    ''' Matches the name and hashed password against the Admin table. On a match it fills the
    ''' session with the admin's ID, permissions, city and previous login details, writes the cookie
    ''' that CheckLogin replays, and records the current IP and time. Without a match it returns
    ''' False and changes nothing.
    ''' </summary>
    Public Shared Function AdminLogin(ByVal UserName As String, ByVal UserPass As String, Optional ByVal PassType As Byte = 0) As Boolean
        UserName = ReplaceTitle(UserName)
        UserPass = ReplaceTitle(UserPass)
        If UserName = "" OrElse UserPass = "" Then
            Return False
        End If

        ' PassType 0 means UserPass arrived as plain text and is hashed here. Any other value
        ' means it is already the stored hash, as when CheckLogin replays the cookie.
        If PassType = 0 Then
            UserPass = MD5(UserPass, 16)
        End If

        Dim dt As DataTable = Data.DbHelper.ExecuteDataset("Select A_UserPass,A_ID,A_Permissions,A_LoginIP,A_LoginDate,A_CityID,A_CityPath From [" & ConfigurationManager.AppSettings("TablePrefix") & "Admin] Where A_UserName='" & UserName.Replace("'", "''") & "' And A_UserPass='" & UserPass.Replace("'", "''") & "'").Tables(0)
        If dt.Rows.Count = 0 Then
            dt.Clear()

            Return False
        Else
            HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin") = UserName
            HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID") = dt.Rows(0)("A_ID").ToString
            HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_Permissions") = dt.Rows(0)("A_Permissions").ToString
            HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID") = dt.Rows(0)("A_CityID").ToString
            HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") = dt.Rows(0)("A_CityPath").ToString

            ' These are read before the update below, so the session holds the previous login's IP
            ' and date, not the current one.
            HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_LoginIP") = dt.Rows(0)("A_LoginIP").ToString
            HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_LoginDate") = dt.Rows(0)("A_LoginDate").ToString

            HttpContext.Current.Response.Cookies(ConfigurationManager.AppSettings("CacheName") & "Admin")("AdminName") = UserName
            ' UserPass is already hashed at this point, which is why CheckLogin passes PassType 1
            ' when it reads this value back.
            HttpContext.Current.Response.Cookies(ConfigurationManager.AppSettings("CacheName") & "Admin")("AdminPass") = UserPass
            dt.Clear()

            ' Relies on the Admin_ID just put into the session, so it must stay after those
            ' assignments.
            Data.DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Admin] Set A_LoginIP='" & getIP() & "',A_LoginDate='" & Now() & "' Where A_ID=" & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID"))

            Return True
        End If
    End Function

    ''' <summary>
    ''' Empties the identity, permission and city session entries and the cookie's AdminName.
    ''' Admin_LoginIP and Admin_LoginDate keep their values.
    ''' </summary>
    Public Shared Sub LoginOut()
        HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin") = ""
        HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID") = ""
        HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_Permissions") = ""
        HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID") = ""
        HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath") = ""

        HttpContext.Current.Response.Cookies(ConfigurationManager.AppSettings("CacheName") & "Admin")("AdminName") = ""
    End Sub

    ''' <summary>
    ''' Ensures an admin is logged in, ending the page otherwise. For city-bound admins it also
    ''' narrows the ByRef CID and CPath the caller passes to that admin's own city.
    ''' </summary>
    Public Shared Sub CheckLogin(Optional ByRef CID As Integer = 0, Optional ByRef CPath As String = ",0,") '检查管理员登录站
        ' When the session has no admin ID but the cookie exists, logs in again from the cookie's
        ' stored name and hashed password.
        If StrInt(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID")) = 0 AndAlso Not HttpContext.Current.Request.Cookies(ConfigurationManager.AppSettings("CacheName") & "Admin") Is Nothing Then
            AdminLogin(ReplaceTitle(HttpContext.Current.Request.Cookies(ConfigurationManager.AppSettings("CacheName") & "Admin").Values("AdminName")), ReplaceTitle(HttpContext.Current.Request.Cookies(ConfigurationManager.AppSettings("CacheName") & "Admin").Values("AdminPass")), 1)
        End If

        If StrInt(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID")) = 0 Then
            ' Sets top.location so that a page shown inside frames sends the whole window to the
            ' login page. Response.End then stops the current page.
            HttpContext.Current.Response.Write("<script language=""javascript"">top.location.href=""Admin_Login.aspx"";</script>")
            HttpContext.Current.Response.End()
        End If

        ' Only admins with a CityID above 0 are confined. For any other admin, CID and CPath come
        ' back unchanged.
        If StrInt(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")) > 0 Then
            If CID > 0 Then
                ' Example: the admin path is ",3,". A requested CPath of ",0,3,12," contains it,
                ' so the request is kept. A requested ",0,5," does not, so it is reset here and
                ' replaced by the admin's own city below.
                If InStr(CPath, HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath")) = 0 Then
                    CID = 0
                    CPath = ",0,"
                End If
            End If
            ' Also covers callers that passed no city, because CID defaults to 0.
            If CID = 0 Then
                CID = HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")
                CPath = HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath")
            End If
        End If
    End Sub

    ''' <summary>
    ''' P names the required permission codes. Codes joined by "|" pass if the admin holds any one
    ''' of them. Codes joined by "," pass only if the admin holds all of them.
    ''' </summary>
    Public Shared Function CheckPermissions(Optional ByVal P = "") As Boolean
        ' A permission string of exactly ",0," grants everything, whatever P is.
        If HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_Permissions") & "" = ",0," Then Return True

        If P <> "" Then
            Dim Ps() As String, i As Int16

            ' Example with session permissions ",2,5,": P "2|7" gives True because 2 is held. P
            ' "2,7" gives False because 7 is missing.
            If InStr(P, "|") Then
                Ps = P.Split("|")
                CheckPermissions = False
                For i = 0 To Val(UBound(Ps))
                    ' Wrapping each code in commas keeps "1" from matching inside ",12,".
                    If InStr(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_Permissions"), "," & Ps(i) & ",") > 0 Then
                        CheckPermissions = True

                        Exit For
                    End If
                Next
            Else
                CheckPermissions = True

                Ps = P.Split(",")
                For i = 0 To Val(UBound(Ps))
                    If InStr(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_Permissions"), "," & Ps(i) & ",") = 0 Then
                        CheckPermissions = False

                        Exit For
                    End If
                Next
            End If
            Ps = Nothing
        Else
            ' An empty P is refused for every admin except the ",0," one.
            CheckPermissions = False
        End If
    End Function

    '删除企业
    Public Shared Sub DelCom(ByVal IDStr As String, Optional ByVal UpCom As Boolean = True)
        ' Only digits, commas and whitespace pass, because IDStr is placed directly into the IN
        ' lists below.
        If Not Regex.IsMatch(IDStr & "", "^[\d,\s]*$") Then Exit Sub

        Dim sReader As SqlClient.SqlDataReader, IDs As String = ""
        ' With UpCom, the user rows are kept but their company fields are reset to defaults and
        ' their company files removed, before the related records below are deleted. Without it,
        ' only those related records go.
        If UpCom = True Then
            sReader = Data.DbHelper.ExecuteReader(CommandType.Text, "Select U_RanNum,U_ComText,U_ComLogo,U_ComBackgroundPic,U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID in (" & IDStr & ")")
            Do While sReader.Read()
                ' The comma list from ExtractionPic is turned into a "|" separated list before it
                ' is passed to UpDateFile.
                UpDateFile("", ExtractionPic(sReader("U_RanNum"), sReader("U_ComText") & "," & sReader("U_ComLogo") & "," & sReader("U_ComBackgroundPic")).Replace(",", "|"))
                ' Collects only IDs that exist in the User table. For users 4 and 9 it builds
                ' ",4,9", and the Substring below turns this into "4,9".
                IDs = IDs & "," & sReader("U_ID")
            Loop
            sReader.Close()

            ' Stops when none of the given IDs matched a user, so no related records are touched.
            If IDs = "" Then Exit Sub
            IDs = IDs.Substring(1)

            Data.DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComMark=0,U_ComName='',U_ComCityID=0,U_ComCityPath=',0,',U_ComIndustryID=0,U_ComIndustryPath=',0,',U_ComText='',U_ComAdd='',U_ComContact='',U_ComTel='',U_ComZipCode='',U_ComWebSite='',U_ComFax='',U_ComLegalRepresentative='',U_ComLicensePic='',U_ComRegDate='2000-1-1',U_ComQQ='',U_ComAliIm='',U_ComMsn='',U_ComEmail='',U_ComLogo='',U_ComTemplateID=0,U_ComTemplateDate='2000-1-1',U_ComPopularity=0,U_ComBackgroundPic='',U_ComMapNid='',U_ComScore_1=0,U_ComScore_2=0,U_ComScore_3=0,U_ComScore_4=0,U_ComScore_5=0,U_ComScoreCount=0,U_ComHaoScoreRate=0,U_ComComments_0=0,U_ComComments_1=0,U_ComComments_2=0,U_ComComments_3=0,U_ComDomain='',U_ComDomainMark=0,U_ComDomainStopDate='2000-1-1',U_ComProductOrderOpen=0,U_ComTj=0 Where U_ID in (" & IDs & ")")

            ' Empties the cached "UserDomain" object, since the domains of these users were just
            ' reset.
            If HttpContext.Current.Cache("UserDomain") Is Nothing = False Then HttpContext.Current.Cache("UserDomain").Clear()
        Else
            ' IDStr is used as given, without checking it against the User table.
            IDs = IDStr
        End If

        '删除企业信息
        sReader = Data.DbHelper.ExecuteReader(CommandType.Text, "Select A_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] Where A_ComID in (" & IDs & ")")
        ' Each record's RanNum is read and its files are deleted before the record itself, since
        ' the RanNum values come from the rows about to be removed. The same order is kept for
        ' ads, coupons, news, photos and products.
        Do While sReader.Read()
            YTGlobal.RanNumDelFile(sReader("A_RanNum"))
        Loop
        sReader.Close()
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] Where A_ComID in (" & IDs & ")")

        '删除企业广告
        sReader = Data.DbHelper.ExecuteReader(CommandType.Text, "Select A_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComAd] Where A_ComID in (" & IDs & ")")
        Do While sReader.Read()
            YTGlobal.RanNumDelFile(sReader("A_RanNum"))
        Loop
        sReader.Close()
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComAd] Where A_ComID in (" & IDs & ")")

        '删除企业分类
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Where T_ComID in (" & IDs & ")")

        '删除企业评论
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComComments] Where C_ComID in (" & IDs & ")")

        '删除企业优惠券
        sReader = Data.DbHelper.ExecuteReader(CommandType.Text, "Select C_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] Where C_ComID in (" & IDs & ")")
        Do While sReader.Read()
            YTGlobal.RanNumDelFile(sReader("C_RanNum"))
        Loop
        sReader.Close()
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] Where C_ComID in (" & IDs & ")")

        '删除企业留言
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComMessage] Where M_ComID in (" & IDs & ")")

        '删除企业新闻
        sReader = Data.DbHelper.ExecuteReader(CommandType.Text, "Select N_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Where N_ComID in (" & IDs & ")")
        Do While sReader.Read()
            YTGlobal.RanNumDelFile(sReader("N_RanNum"))
        Loop
        sReader.Close()
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComNews] Where N_ComID in (" & IDs & ")")

        '删除企业在线
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComOnline] Where O_ComID in (" & IDs & ")")

        '删除企业图片
        sReader = Data.DbHelper.ExecuteReader(CommandType.Text, "Select P_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where P_ComID in (" & IDs & ")")
        Do While sReader.Read()
            YTGlobal.RanNumDelFile(sReader("P_RanNum"))
        Loop
        sReader.Close()
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComPhotos] Where P_ComID in (" & IDs & ")")

        '删除企业产品
        sReader = Data.DbHelper.ExecuteReader(CommandType.Text, "Select P_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where P_ComID in (" & IDs & ")")
        Do While sReader.Read()
            YTGlobal.RanNumDelFile(sReader("P_RanNum"))
        Loop
        sReader.Close()
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where P_ComID in (" & IDs & ")")

        '删除产品订单
        Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ProductOrder] Where O_ComID in (" & IDs & ")")
    End Sub
End Class
