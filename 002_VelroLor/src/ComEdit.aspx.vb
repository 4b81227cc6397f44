Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Net.Mail
Imports System.Net.Mime
Imports VelroLor.Comm
Imports System.Text
Imports VelroLor.Data
Imports System.Configuration
Imports System.Web.UI
Imports AlipayClass

Partial Class _UserCenter_ComEdit
    Inherits System.Web.UI.Page
    Public ComMark As Integer
    ''' <summary>
    ''' Holds the single row of the logged-in user's record. Page_Load fills it, and Save reads the
    ''' stored values from it, so Save works only after Page_Load has run its query.
    ''' </summary>
    Dim Dt As DataTable
    Dim UserID As Integer
    Dim Temp As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' CheckLogin is passed a script that sends the browser to login.aspx, with this page's
        ' link in the Page parameter so the user can come back here after logging in.
        YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/ComEdit.aspx") & "'</script>")
        UserID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        ' Row 0 is read below with no count check, so an id that has no matching user row raises
        ' an exception instead of showing the page.
        Dt = DbHelper.ExecuteDataset("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & UserID).Tables(0)
        ' ComMark 0 means no shop has been opened yet. Save uses this to decide whether the
        ' opening fee must be checked.
        ComMark = CInt(Dt.Rows(0).Item("U_ComMark"))
        ' A request with act=save runs Save and then ends the response, so the template is never
        ' rendered for a save. Save writes its own error or script output.
        If LCase(YTGlobal.ReplaceTitle(Request.QueryString("act"))) = "save" Then
            Save()
            Response.End()
        End If
        Dim Tem As New Template
        Temp = Tem.LoadTemplate("ComEdit")
        If Temp = "" Then
            Dt.Dispose()
            Dt = Nothing
            Tem = Nothing
            YTGlobal.ShowErr("模板文件丢失！")
            Response.End()
        End If
        ' Fills the template with every column of the user row. Mid drops the first two characters
        ' of the column name, so U_ComName becomes the placeholder {@comname@}.
        For i As Integer = 0 To Dt.Columns.Count - 1
            Temp = Replace(Temp, "{@" & LCase(Mid(Dt.Columns(i).ColumnName, 3)) & "@}", Dt.Rows(0)(i).ToString)
        Next
        Dt.Dispose()
        Dt = Nothing
        Container.InnerHtml = Tem.ShowTemplate("", Temp)
        Tem = Nothing
    End Sub
    ''' <summary>
    ''' Builds one UPDATE statement for the user row, one field at a time. Any failed required field
    ''' (name, region, industry, introduction) shows an error and exits before the database is
    ''' changed.
    ''' </summary>
    Public Sub Save()
        '开通收费计算
        If ComMark = 0 Then
            ' Index 0 of the comreg cache is the opening fee. It is compared with the U_Virtual
            ' balance, and only for a shop that is not yet opened.
            If Dt.Rows(0).Item("U_Virtual") < YTGlobal.Strint(YTGlobal.GetCache("comreg")(0)) Then
                Dt.Dispose()
                Dt = Nothing
                YTGlobal.ShowErr("您的余额不足，请先<a href=""" & YTGlobal.PageLink("UserRecharge.aspx") & """>冲值</a>。")
                Exit Sub
            End If
        End If
        Dim Sql As New StringBuilder
        Dim AllPic As String = ""
        Dim Tempid As Integer
        Dim ComPath As String = ""
        Dim IndustryID As Integer
        Dim IndustryPath As String = ""
        Dim ComPathDeep As Integer
        Dim IndustryPathDeep As Integer
        '商铺
        '   U_ComMark 
        '   U_ComName	
        Sql.Append("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set ")
        Temp = YTGlobal.ReplaceTitle(Request.Form("ComName"))
        If Temp = "" Then
            Dt.Dispose()
            Dt = Nothing
            YTGlobal.ShowErr("请填写商铺名称!<br />")
            Exit Sub
        End If
        Sql.Append("U_ComName='" & Temp & "'")
        '   U_ComCityID	
        '   U_ComCityPath	
        Tempid = YTGlobal.Strint(Request.Form("comcityid"))
        ' CheckCID takes Tempid together with ComPath and ComPathDeep. The zero test that follows
        ' rejects the request when no region id remains, and ComPath is stored next to the id.
        YTGlobal.CheckCID(Tempid, ComPath, ComPathDeep, "", 0)
        If Tempid = 0 Then
            Dt.Dispose()
            Dt = Nothing
            YTGlobal.ShowErr("请选择所在地区!<br />")
            Exit Sub
        End If
        Sql.Append(",U_ComCityID=" & Tempid & ",U_ComCityPath='" & ComPath & "'")

        '   U_ComIndustryID	U_ComIndustryPath
        Tempid = YTGlobal.Strint(Request.Form("comindustryid"))
        ' Follows the same pattern for the industry, using CheckIID and IndustryPath.
        YTGlobal.CheckIID(Tempid, IndustryPath, IndustryPathDeep, "", 0)
        If Tempid = 0 Then
            Dt.Dispose()
            Dt = Nothing
            YTGlobal.ShowErr("请选择所属行业!<br />")
            Exit Sub
        End If
        Sql.Append(",U_ComIndustryID=" & Tempid & ",U_ComIndustryPath='" & IndustryPath & "'")

        '   U_ComText		
        Temp = Ubb.ubb2html(Request.Form("ComText")).ToString.Replace("'", "''")
        If Temp = "" Then
            Dt.Dispose()
            YTGlobal.ShowErr("请填写商铺介绍!<br />")
            Exit Sub
        End If
        Sql.Append(",U_ComText='" & Temp & "'")
        ' AllPic collects every picture the record still uses. It starts with the images found in
        ' the introduction HTML, matched against the user's U_RanNum, and is handed to UpDateFile
        ' after the file reset.
        AllPic = YTGlobal.ExtractionPic(Dt.Rows(0).Item("U_RanNum"), Temp) & ","
        '   U_ComZipCode	
        Temp = YTGlobal.ReplaceTitle(Request.Form("ComZipCode"))
        ' Zip code, website and email are added only when ReTest accepts them. An invalid value
        ' leaves the stored column unchanged and produces no error.
        If YTGlobal.ReTest(Temp, "zipcode") Then Sql.Append(",U_ComZipCode='" & Temp & "'")
        '   U_ComWebSite	
        Temp = YTGlobal.ReplaceTitle(Request.Form("ComWebSite"))
        If YTGlobal.ReTest(Temp, "url") Then Sql.Append(",U_ComWebSite='" & Temp & "'")
        '   U_ComLogo	
        Temp = YTGlobal.ExtractionPic(Dt.Rows(0).Item("U_RanNum"), YTGlobal.ReplaceTitle(Request.Form("ComLogo")))
        Sql.Append(",U_ComLogo='" & Temp & "'")
        AllPic = AllPic & Temp & ","
        '   U_ComEmail	
        Temp = YTGlobal.ReplaceTitle(Request.Form("ComEmail"))
        If YTGlobal.ReTest(Temp, "email") Then Sql.Append(",U_ComEmail='" & Temp & "'")
        '   U_comproductorderopen	
        Temp = YTGlobal.Strint(Request.Form("comproductorderopen"))
        Dim AlipayPartner As String = ""
        Dim AlipayKey As String = ""
        Dim AlipayEmail As String = ""
        If YTGlobal.GetCache("WebSet")(57) = "1" Then
            AlipayPartner = YTGlobal.ReplaceTitle(Request.Form("AlipayPartner"))
            AlipayKey = YTGlobal.ReplaceTitle(Request.Form("AlipayKey"))
            AlipayEmail = YTGlobal.ReplaceTitle(Request.Form("AlipayEmail"))
            If Not YTGlobal.ReTest(AlipayEmail, "email") Then
                AlipayEmail = ""
            End If
            If Temp = "2" Then
                If AlipayPartner = "" OrElse AlipayKey = "" OrElse AlipayEmail = "" Then
                    Temp = "1"
                End If
            End If
            If Val(Temp) < 0 OrElse Val(Temp) > 2 Then Temp = "0"
        Else
            If Val(Temp) < 0 OrElse Val(Temp) > 1 Then Temp = "0"
        End If
        ' The Alipay columns are always written. When the feature is off, they are written as
        ' empty strings.
        Sql.Append(",U_comproductorderopen=" & Temp & ",U_AlipayPartner='" & AlipayPartner & "',U_AlipayKey='" & AlipayKey & "',U_AlipayEmail='" & AlipayEmail & "'")
    

        '   U_Pic_1		
        If IsNothing(Request.Form("Pic_1")) Then
            AllPic = AllPic & Dt.Rows(0).Item("U_Pic_1") & ","
        Else
            Temp = YTGlobal.ExtractionPic(Dt.Rows(0).Item("U_RanNum"), Request.Form("Pic_1"))
            Sql.Append(",U_Pic_1='" & Temp & "'")
            AllPic = AllPic & Temp & ","
        End If
       
        '   U_Pic_2
        If IsNothing(Request.Form("Pic_2")) Then
            AllPic = AllPic & Dt.Rows(0).Item("U_Pic_2") & "|"
        Else
            Temp = YTGlobal.ExtractionPic(Dt.Rows(0).Item("U_RanNum"), Request.Form("Pic_2"))
            Sql.Append(",U_Pic_2='" & Temp & "'")
            AllPic = AllPic & Temp & ","
        End If

        ' Adds the user's other stored pictures (face, ID, licence, background) so they stay in
        ' the kept list as well.
        AllPic = AllPic & Dt.Rows(0).Item("U_UserFace") & "|" & Dt.Rows(0).Item("U_IDPic") & "|" & Dt.Rows(0).Item("U_ComLicensePic") & "|" & Dt.Rows(0).Item("U_ComBackgroundPic") & "|"

        '商铺地址
        '   U_ComAdd		
        '   U_ComMapNid	
        '   U_ComContact	
        '   U_ComTel		
        '   U_ComFax		
        '   U_ComLegalRepresentative 

        DbHelper.ExecuteNonQuery("UpDate  [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_Dy=0 Where F_RanNum='" & Dt.Rows(0).Item("U_RanNum") & "'")
        YTGlobal.UpDateFile(AllPic.Replace(",", "|"), "")

        Sql.Append(",U_ComAdd='" & YTGlobal.ReplaceTitle(Request.Form("ComAdd")) & "',U_ComMapNid='" & YTGlobal.ReplaceTitle(Request.Form("ComMapNid")) & "',U_ComContact='" & YTGlobal.ReplaceTitle(Request.Form("ComContact")) & "',U_ComTel='" & YTGlobal.ReplaceTitle(Request.Form("ComTel")) & "',U_ComFax='" & YTGlobal.ReplaceTitle(Request.Form("ComFax")) & "',U_ComLegalRepresentative='" & YTGlobal.ReplaceTitle(Request.Form("ComLegalRepresentative")) & "'")
        '扩展字段

        If Not IsNothing(Request.Form("date_1")) Then
            Temp = Request.Form("date_1")
            ' A value that is not a date is read as a day offset from today. For example, "30"
            ' stores today plus 30 days.
            If Not IsDate(Temp) Then
                Temp = DateAdd("d", YTGlobal.Strint(Temp), Today)
            End If
            Sql.Append(",U_Date_1='" & Temp & "'")
        End If

        If Not IsNothing(Request.Form("date_2")) Then
            Temp = Request.Form("date_2")
            If Not IsDate(Temp) Then
                Temp = DateAdd("d", YTGlobal.Strint(Temp), Today)
            End If
            Sql.Append(",U_Date_2='" & Temp & "'")
        End If

        If Not IsNothing(Request.Form("Longstr_1")) Then
            ' Long strings are cut to 500 characters, and the text fields below are cut to 5000
            ' characters.
            Sql.Append(",U_Longstr_1='" & Left(YTGlobal.ReplaceTitle(Request.Form("Longstr_1")), 500) & "'")
        End If

        If Not IsNothing(Request.Form("Longstr_2")) Then
            Sql.Append(",U_Longstr_2='" & Left(YTGlobal.ReplaceTitle(Request.Form("Longstr_2")), 500) & "'")
        End If

        If Not IsNothing(Request.Form("text_1")) Then
            Sql.Append(",U_text_1='" & Left(YTGlobal.ReplaceText(Request.Form("text_1")), 5000) & "'")
        End If

        If Not IsNothing(Request.Form("text_2")) Then
            Sql.Append(",U_text_2='" & Left(YTGlobal.ReplaceText(Request.Form("text_2")), 5000) & "'")
        End If

        ' Writes the extension columns int_1 to int_5 and str_1 to str_5, but only those that are
        ' present in the form.
        For i As Integer = 1 To 5
            If Not IsNothing(Request.Form("int_" & i)) Then
                Sql.Append(",U_int_" & i & "=" & YTGlobal.Strint(Request.Form("int_" & i)))
            End If
            If Not IsNothing(Request.Form("str_" & i)) Then
                Sql.Append(",U_str_" & i & "='" & YTGlobal.ReplaceTitle(Request.Form("str_" & i)) & "'")
            End If
        Next

        ' Handles the first opening of a shop. When comreg item 1 is 0, the mark becomes 1 and the
        ' message says the shop awaits review; otherwise the mark becomes 2. The success script is
        ' written before the UPDATE runs, and the browser runs it only after the response ends.
        If Dt.Rows(0).Item("U_ComMark") = 0 Then
            Sql.Append(",U_ComRegDate=getDate()")
            If YTGlobal.Strint(YTGlobal.GetCache("comreg")(1)) = 0 Then
                Sql.Append(",U_ComMark=1")
                Response.Write("<script>alert('恭喜您，开通成功，请等待管理员审核！');location='ComEdit.aspx';</script>")
            Else
                Sql.Append(",U_ComMark=2")
                Response.Write("<script>alert('恭喜您，开通成功！');location='ComEdit.aspx';</script>")
            End If
            ' The opening fee from comreg item 0 is charged only when it is greater than zero.
            If YTGlobal.Strint(YTGlobal.GetCache("comreg")(0)) > 0 Then
                YTGlobal.VirtualConsume(1, YTGlobal.Strint(YTGlobal.GetCache("comreg")(0)), UserID, "开通商铺收费")
            End If

            '预定完全选中项目
            '单页	                  首页	关于	       产品	    新闻	 优惠券	商铺点评	留言反馈	电子相册
            '文字标题                首页	商铺介绍	产品展示	新闻动态	优惠券	商铺点评	留言反馈	电子相册	联系我们
            '目标                                _self       _self       _self	_self	_self	 _self	    _self	    _self	    _self
            '页面                    index      about	     product	 news	 coupons comments message   photos	    contact
            '链接分组参数                       about       productlist newslist couponslist         message photoslist
            Dim Com() As String = New String() {"首页", "商铺介绍", "产品展示", "新闻动态", "优惠券", "商铺点评", "留言反馈", "电子相册", "联系我们"}
            ' These four arrays run in parallel, one entry per default shop menu item. Each insert
            ' stores Target in T_SelcolType and Target2 in T_Target.
            Dim Target() As String = New String() {"index", "about", "product", "news", "coupons", "comments", "message", "photos", "contact"}
            Dim Target2() As String = New String() {"_self", "_self", "_self", "_self", "_self", "_self", "_self", "_self", "_self"}
            Dim SelcolType() As String = New String() {"index", "about", "productlist", "newslist", "couponslist", "comments", "message", "photoslist", "contact"}
            Dim Url As String = ""
            For i As Int16 = 0 To UBound(Com)
                ' The home entry's URL template has no page part. Each other entry appends its
                ' SelcolType name plus ".aspx", for example productlist.aspx.
                If i = 0 Then
                    Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},)$}"
                Else
                    Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#}," & SelcolType(i) & ".aspx)$}"
                End If
                Dim MaxId As Integer
                ' MaxId receives the new row id from this ExecuteNonQuery overload. T_OrderID is
                ' i+1, so the entries are numbered 1 to 9.
                DbHelper.ExecuteNonQuery(MaxId, "Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] (T_Name,T_OrderID,T_ComID,T_Type,T_Target,T_SelcolType,T_Url) values ('" & Com(i) & "'," & i + 1 & "," & UserID & ",2,'" & Target2(i) & "','" & Target(i) & "','" & Url & "')")
                ' Sets the path from the new id after the insert. For example, id 57 gives
                ' ",0,57,".
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Set T_Path=',0," & MaxId & ",' Where T_ID=" & MaxId)
            Next
            Erase Com
            Erase Target
            Erase Target2
            Erase SelcolType

        Else
            Response.Write("<script>alert('恭喜您，修改成功！');location='ComEdit.aspx';</script>")
        End If
        ' The user row is updated last, after the file list and the category rows have been
        ' written.
        DbHelper.ExecuteNonQuery(Sql.ToString & " Where U_ID=" & UserID)
        Sql = Nothing
        Response.End()
  
    End Sub

End Class
