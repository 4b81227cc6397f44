Imports Microsoft.VisualBasic
Imports System.Web.Security
Imports System.Configuration
Imports System.Web.HttpContext
Imports System.Web
Imports VelroLor.Comm
Imports VelroLor.Data


Partial Public Class Admin_ComEdit
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shows and saves one shop record from the prefixed User table, limited to rows whose
    ''' U_ComMark is 1 or 2. Page_Load checks the admin login and permission "4", then loads the row
    ''' for the ID query value into Dt. With act=save it calls Save; otherwise it fills the
    ''' Admin_ComEdit template from that row. Save reads current values from Dt (mark, domain,
    ''' RanNum and stored pictures) while it builds a single UPDATE statement in a StringBuilder, so
    ''' Dt must be loaded before Save runs. Each error exit disposes Dt before calling ShowErr.
    ''' </summary>
    Private ThisID As Integer
    Private SqlStr As String

    Private ErrStr As String
    Public ComMark As Integer
    ''' <summary>
    ''' Holds the row loaded in Page_Load; Save reads Dt.Rows(0) again, and the reference is cleared
    ''' once the row is no longer needed.
    ''' </summary>
    Private Dt As DataTable
    ''' <summary>
    ''' Taken from the ID query value; Save uses it in the final WHERE clause and in the domain edit
    ''' call.
    ''' </summary>
    Private UserID As Integer
    Private Temp As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim T1 As Integer
        Admin.CheckLogin()
        If Admin.CheckPermissions("4") = False Then
            Response.Write("您无权编辑会员！")
            Response.End()
        End If
        Dim t As Template

        UserID = Strint(Request.QueryString("ID"))
        ' The U_ComMark range means only marks 1 and 2 can be edited; any other ID returns an
        ' empty table and takes the error path below.
        Dt = DbHelper.ExecuteDataset("Select * From [" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "User] Where U_ComMark>0 And U_ComMark<3 And U_ID=" & UserID).Tables(0)
        If Dt.Rows.Count = 0 Then
            Dt.Dispose() : Dt = Nothing
            ShowErr("参数错误！")
            Exit Sub
        End If
        ' Save is dispatched only after the row is known to exist, because it reads Dt.Rows(0)
        ' without checking.
        If LCase(ReplaceTitle(Request.QueryString("act"))) = "save" Then
            Save()
            Exit Sub
        Else
            t = New Template

            Temp = t.LoadTemplate("Admin_ComEdit")
            If Temp = "" Then
                Dt.Dispose() : Dt = Nothing
                ShowErr("模板文件丢失！")
                Exit Sub
            End If
            ' Each placeholder uses the column name without its first two characters, lowercased,
            ' so column U_ComName fills {@comname@}. Count -1 replaces every occurrence, and the
            ' binary compare makes the match case-sensitive.
            For T1 = 0 To Dt.Columns.Count - 1
                Temp = Replace(Temp, "{@" & LCase(Mid(Dt.Columns(T1).ColumnName, 3)) & "@}", Dt.Rows(0).Item(T1).ToString, , -1, CompareMethod.Binary)
            Next
            Dt.Dispose() : Dt = Nothing
            Me.Response.Write(Head(t))
            Me.Response.Write(t.ShowTemplate("", Temp))
            t = Nothing
        End If


    End Sub


    Public Sub Save()
        Dim UpdateSql As New Text.StringBuilder
        Dim ComCityPath, ComCityName, ComIndustryPath, ComIndustryName As String
        Dim ComCityID, T1, ComIndustryID, T2, T3, T4 As Integer
        Dim ComText As String
        Dim Newdomain As String
        Dim pic_array As String = ""
        Dim AlipayPartner, AlipayKey, AlipayEmail As String

        AlipayPartner = ""
        AlipayKey = ""
        AlipayEmail = ""
        Newdomain = ""
        ComText = ""

        ' Every later block appends a leading ",Column=value" pair, so U_ComName must be the first
        ' pair and must have no comma.
        UpdateSql.Append("UpDate [" + System.Configuration.ConfigurationManager.AppSettings("TablePrefix") + "User] Set ")
        Temp = ReplaceTitle(Request.Form("ComName"))
        If Temp = "" Then
            Dt.Dispose() : Dt = Nothing
            ShowErr("请填写商铺名称!<br />")
            Exit Sub
        End If
        UpdateSql.Append("U_ComName='" & Temp & "'")

        ' Given the Page_Load filter this test always passes. A posted ComMark of 2 keeps 2, and
        ' any other value becomes 1.
        If Dt.Rows(0).Item("U_ComMark") < 3 Then
            UpdateSql.Append(",U_ComMark=" & IIf(Strint(Request.Form("ComMark")) = 2, 2, 1))
        End If
        ' A posted ComTj of 0 stays 0, and any other value is stored as 1.
        UpdateSql.Append(",U_ComTj=" & IIf(Strint(Request.Form("ComTj")) = 0, 0, 1))


        Newdomain = ReplaceTitle(Request.Form("ComDomain"))
        ' The domain is validated and checked for availability only when it differs from the
        ' stored one. An empty new domain clears the column without checks.
        If Newdomain <> Dt.Rows(0).Item("U_ComDomain").ToString() Then
            If Newdomain <> "" Then
                If isdomain(Newdomain) = False Then
                    Dt.Dispose() : Dt = Nothing
                    ShowErr("域名不合法！")
                    Exit Sub
                Else
                    If _Ajax_CheckDomain.CheckDomain(Newdomain, "") = False Then
                        Dt.Dispose() : Dt = Nothing
                        ShowErr("域名已被占用！")
                        Exit Sub
                    End If
                End If
            End If

            UpdateSql.Append(",U_ComDomain='" & Newdomain & "'")
        End If
        ' An empty domain resets the stop date to 2000-1-1 and the mark to 0. Otherwise the posted
        ' stop date goes through CDate, which throws on an unparsable value, and the mark is
        ' normalised to 0 or 1.
        If Newdomain = "" Then
            UpdateSql.Append(",U_ComDomainStopDate='2000-1-1',U_ComDomainMark=0")
        Else
            UpdateSql.Append(",U_ComDomainStopDate='").Append(CDate(ReplaceTitle(Request.Form("ComDomainStopDate")))).Append("',U_ComDomainMark=" & IIf(Strint(Request.Form("ComDomainMark")) = 0, 0, 1))
        End If

        ComCityID = Strint(Request.Form("comcityid"))
        ComCityPath = "" : ComCityName = ""
        ' ComCityID is tested after CheckCID returns, so the region check sees whatever value the
        ' call leaves. The path written to the row comes from the same call.
        CheckCID(ComCityID, ComCityPath, T1, ComCityName, T2)
        If ComCityID = 0 Then
            Dt.Dispose() : Dt = Nothing
            ShowErr("请选择所在地区!<br />")
            Exit Sub
        End If
        UpdateSql.Append(",U_ComCityID=" & ComCityID & ",U_ComCityPath='" & ComCityPath & "'")


        ComIndustryID = Strint(Request.Form("comindustryid"))
        ComIndustryPath = "" : ComIndustryName = ""
        CheckIID(ComIndustryID, ComIndustryPath, T3, ComIndustryName, T4)
        If ComIndustryID = 0 Then
            Dt.Dispose() : Dt = Nothing
            ShowErr("请选择所属行业!<br />")
            Exit Sub
        End If
        UpdateSql.Append(",U_ComIndustryID=" & ComIndustryID & ",U_ComIndustryPath='" & ComIndustryPath & "'")

        ' Single quotes are doubled before the empty check so the converted HTML can be placed
        ' inside the SQL literal.
        Temp = Ubb.ubb2html(Request.Form("ComText")).ToString.Replace("'", "''")
        If Temp = "" Then
            Dt.Dispose()
            ShowErr("请填写商铺介绍!<br />")
            Exit Sub
        End If
        UpdateSql.Append(",U_ComText='" & Temp & "'")
        ' pic_array collects every picture reference still used by the record, first
        ' comma-separated and turned into "|" separators before UpDateFile.
        pic_array = ExtractionPic(Dt.Rows(0).Item("U_RanNum"), Temp) & ","


        Temp = ReplaceTitle(Request.Form("ComZipCode"))
        If ReTest(Temp, "zipcode") = True Then
            UpdateSql.Append(",U_ComZipCode='" & Temp & "'")
        End If

        Temp = ReplaceTitle(Request.Form("ComWebSite"))
        If ReTest(Temp, "url") = True Then
            UpdateSql.Append(",U_ComWebSite='" & Temp & "'")
        End If
        Temp = ExtractionPic(Dt.Rows(0).Item("U_RanNum"), ReplaceTitle(Request.Form("ComLogo")))
        UpdateSql.Append(",U_ComLogo='" & Temp & "'")
        pic_array = pic_array & Temp & ","

        Temp = ReplaceTitle(Request.Form("ComEmail"))
        If ReTest(Temp, "email") = True Then
            UpdateSql.Append(",U_ComEmail='" & Temp & "'")
        End If

        ' Order-open mode. When WebSet entry 57 is not "1", the three Alipay values are read and
        ' an invalid email is blanked. Mode 2 then falls back to 1 unless all three are filled,
        ' and the allowed range is 0–2. For example, "2" with an empty AlipayKey becomes "1".
        ' Otherwise only 0–1 is allowed, and the Alipay columns are written as empty strings.
        Temp = Strint(Request.Form("comproductorderopen"))
        Dim WebSet As Array = GetCache("WebSet")
        If WebSet(57) <> "1" Then
            AlipayPartner = ReplaceTitle(Request.Form("AlipayPartner"))
            AlipayKey = ReplaceTitle(Request.Form("AlipayKey"))
            AlipayEmail = ReplaceTitle(Request.Form("AlipayEmail"))
            If ReTest(AlipayEmail, "email") = False Then
                AlipayEmail = ""
            End If

            If Temp = "2" AndAlso (AlipayPartner = "" OrElse AlipayKey = "" OrElse AlipayEmail = "") Then
                Temp = "1"
            End If
            If Val(Temp) < 0 OrElse Val(Temp) > 2 Then
                Temp = "0"
            End If
        Else
            If Val(Temp) < 0 OrElse Val(Temp) > 1 Then
                Temp = "0"
            End If
        End If
        UpdateSql.Append(",U_comproductorderopen=" & Temp & ",U_AlipayPartner='" & AlipayPartner & "',U_AlipayKey='" & AlipayKey & "',U_AlipayEmail='" & AlipayEmail & "'")
        ' When a Pic field is not posted, the stored picture stays in pic_array so it is still
        ' counted as used, and its column is left unchanged.
        If IsNothing(Request.Form("Pic_1")) Then
            pic_array = pic_array & Dt.Rows(0).Item("U_Pic_1") & ","
        Else
            Temp = ExtractionPic(Dt.Rows(0).Item("U_RanNum"), Request.Form("Pic_1"))
            UpdateSql.Append(",U_Pic_1='" & Temp & "'")
            pic_array = pic_array & Temp & ","
        End If
        If IsNothing(Request.Form("Pic_2")) Then
            pic_array = pic_array & Dt.Rows(0).Item("U_Pic_2") & "|"
        Else
            Temp = ExtractionPic(Dt.Rows(0).Item("U_RanNum"), Request.Form("Pic_2"))
            UpdateSql.Append(",U_Pic_2='" & Temp & "'")
            pic_array = pic_array & Temp & ","
        End If
        pic_array = pic_array & Dt.Rows(0).Item("U_UserFace") & "|" & Dt.Rows(0).Item("U_IDPic") & "|" & Dt.Rows(0).Item("U_ComLicensePic") & "|" & "|" & Dt.Rows(0).Item("U_ComBackgroundPic") & "|"
        ' Every upload row with this RanNum first gets F_Dy=0; UpDateFile then receives the
        ' "|"-joined list of pictures the record still references.
        DbHelper.ExecuteNonQuery("UpDate  [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_Dy=0 Where F_RanNum='" & Dt.Rows(0).Item("U_RanNum") & "'")

        UpDateFile(pic_array.Replace(",", "|"))

        ' Dt is not read after this point.
        Dt.Dispose() : Dt = Nothing

        UpdateSql.Append(",U_ComAdd='" & ReplaceTitle(Request.Form("ComAdd")) & "',U_ComMapNid='" & ReplaceTitle(Request.Form("ComMapNid")) & "',U_ComContact='" & ReplaceTitle(Request.Form("ComContact")) & "',U_ComTel='" & ReplaceTitle(Request.Form("ComTel")) & "',U_ComFax='" & ReplaceTitle(Request.Form("ComFax")) & "',U_ComLegalRepresentative='" & ReplaceTitle(Request.Form("ComLegalRepresentative")) & "'")

        Temp = Strint(Request.Form("comtemplateid"))
        ' A template ID is accepted only if it exists in the cached ComTemplate XML. One marked
        ' c_default=1 is stored as 0, and the template date is written only in this branch and
        ' only when it parses as a date.
        If Val(Temp) > 0 Then
            Dim Xmldoc As Xml.XmlDocument = LoadCacheList("ComTemplate")
            Dim XNode As Xml.XmlNode = Xmldoc.DocumentElement.SelectSingleNode("comtemplate[@c_id='" & Temp & "']")
            If Not XNode Is Nothing Then
                If XNode.Attributes("c_default").Value = "1" Then Temp = "0"
                UpdateSql.Append(",U_ComTemplateID=" & Temp)
                Temp = Request.Form("ComTemplateDate")
                If IsDate(Temp) Then UpdateSql.Append(",U_ComTemplateDate='" & Temp & "'")
                XNode = Nothing
            End If
            Xmldoc = Nothing
        End If

        ' A value that is not a date is taken as a day offset from today, so "30" stores today
        ' plus 30 days.
        If Not IsNothing(Request.Form("date_1")) Then
            Temp = Request.Form("date_1")
            If Not IsDate(Temp) Then
                Temp = DateAdd("d", Strint(Temp), Today)
            End If
            UpdateSql.Append(",U_Date_1='" & Temp & "'")
        End If
        If Not IsNothing(Request.Form("date_2")) Then
            Temp = Request.Form("date_2")
            If Not IsDate(Temp) Then
                Temp = DateAdd("d", Strint(Temp), Today)
            End If
            UpdateSql.Append(",U_Date_2='" & Temp & "'")
        End If
        ' Each optional custom field is written only when posted. The long-string fields are cut
        ' to 500 characters and the text fields to 5000.
        If Not IsNothing(Request.Form("Longstr_1")) Then UpdateSql.Append(",U_Longstr_1='" & Left(ReplaceTitle(Request.Form("Longstr_1")), 500) & "'")
        If Not IsNothing(Request.Form("Longstr_2")) Then UpdateSql.Append(",U_Longstr_2='" & Left(ReplaceTitle(Request.Form("Longstr_2")), 500) & "'")
        If Not IsNothing(Request.Form("text_1")) Then UpdateSql.Append(",U_text_1='" & Left(ReplaceText(Request.Form("text_1")), 5000) & "'")
        If Not IsNothing(Request.Form("text_2")) Then UpdateSql.Append(",U_text_2='" & Left(ReplaceText(Request.Form("text_2")), 5000) & "'")
        For T1 = 1 To 5
            If Not IsNothing(Request.Form("int_" & T1)) Then UpdateSql.Append(",U_int_" & T1 & "=" & Strint(Request.Form("int_" & T1)))
            If Not IsNothing(Request.Form("str_" & T1)) Then UpdateSql.Append(",U_str_" & T1 & "='" & ReplaceTitle(Request.Form("str_" & T1)) & "'")
        Next

        Response.Write("<script>alert('修改成功！');location='Admin_ComList.aspx';</script>")
        ' The WHERE clause is added only here, when the statement runs. UserDomain.Edit then gets
        ' the posted domain, which is empty when the domain was cleared.
        DbHelper.ExecuteNonQuery(UpdateSql.ToString & " Where U_ID=" & UserID)
        Call UserDomain.Edit(UserID, Newdomain)
        UpdateSql = Nothing

    End Sub


End Class
