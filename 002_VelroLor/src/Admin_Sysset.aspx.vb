Imports System.Web.UI.WebControls
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Data.SqlClient

Partial Class Admin_Sysset
    Inherits System.Web.UI.Page
    Dim Dr As DataTable
    ''' <summary>
    ''' On the first GET, fills the form from the Setup table and cached settings. A postback skips
    ''' this, so the user's entries stay in the controls. The permission check runs on every
    ''' request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Value() As String
        Dim Ctrl As System.Web.UI.Control
        Dim A As Integer = 0
        Dim B As String = ",0,"
        Admin.CheckLogin(A, B)
        If Admin.CheckPermissions("") = False Then
            Response.Write("您无权管理系统设置！")
            ' Response.End stops the request here, so a caller without permission never reaches
            ' the form-filling code or the Button1 handler.
            Response.End()
        Else
            If IsPostBack = False Then
                ' Only the first row of the Setup table is read. The table name is built from the
                ' TablePrefix app setting, the same way as every other query in this page.
                Dr = DbHelper.ExecuteDataset("Select S_AuthEmailHtml,S_AuthMobileMessage,S_SmsID,S_SmsPass From [" & ConfigurationManager.AppSettings("TablePrefix") & "Setup]").Tables(0)
                AuthEmailHtml.Text = Dr.Rows(0)("S_AuthEmailHtml")
                AuthMobileMessage.Text = Dr.Rows(0)("S_AuthMobileMessage")
                smsid.Text = Dr.Rows(0)("S_SmsID")
                smspass.Text = Dr.Rows(0)("S_SmsPass")
                Dr.Clear()
                ' These four checkboxes are set by hand because the loop below only handles
                ' TextBox, RadioButtonList and DropDownList controls.
                UserReg_14.Checked = YTGlobal.GetCache("UserReg")(14) = "1"
                UserReg_13.Checked = YTGlobal.GetCache("UserReg")(13) = "1"
                WebSet_56.Checked = YTGlobal.GetCache("WebSet")(56) = "1"
                WebSet_57.Checked = YTGlobal.GetCache("WebSet")(57) = "1"
                ' Only direct children of the form are visited. A control nested inside another
                ' container is not reached by this loop.
                For Each Ctrl In Me.Page.Form.Controls
                    If Ctrl.ID <> Nothing Then
                        Value = Split(Ctrl.ID.ToLower, "_")
                        ' Only IDs with exactly one underscore qualify. For example, "WebSet_3"
                        ' becomes "webset" and "3", which reads GetCache("webset")("3").
                        ' "AuthEmailHtml" and "a_b_c" are skipped.
                        If UBound(Value) = 1 Then
                            ' The match is on the exact runtime type name, so a subclass of these
                            ' controls falls through without being set.
                            Select Case Ctrl.GetType.ToString
                                Case GetType(TextBox).ToString
                                    DirectCast(Ctrl, TextBox).Text = YTGlobal.GetCache(Value(0))(Value(1))
                                Case GetType(RadioButtonList).ToString
                                    DirectCast(Ctrl, RadioButtonList).SelectedValue = YTGlobal.GetCache(Value(0))(Value(1))
                                Case GetType(DropDownList).ToString
                                    DirectCast(Ctrl, DropDownList).SelectedValue = YTGlobal.GetCache(Value(0))(Value(1))
                            End Select
                        End If
                    End If
                Next
                Value = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds each pipe-delimited settings string and appends it to one UPDATE. Field positions
    ''' must match the indices that Page_Load and other readers use with GetCache.
    ''' </summary>
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim A As Integer
        Dim Business As SqlDataReader
        Dim B As Integer
        Dim Sql As String
        Dim Item As Object
        Dim newstring As New Text.StringBuilder
        For A = 0 To 8
            If A = 4 Then
                ' Field 4 is filtered with AdminReplace, while fields 0–8 otherwise go through
                ' ReplaceTitle.
                newstring.Append(AdminReplace(Request.Form("WebSet_" & A))).Append("|")
            Else
                newstring.Append(ReplaceTitle(Request.Form("WebSet_" & A))).Append("|")
            End If
        Next
        newstring.Append(Strint(Request.Form("WebSet_9"))).Append("|")
        ' Pipes are stripped from field 10 so its text cannot shift the positions of every later
        ' field. From here on, each field is prefixed with "|" instead of followed by one.
        newstring.Append(AdminReplace(Replace(Request.Form("WebSet_10"), "|", "")))
        For A = 11 To 18
            newstring.Append("|").Append(ReplaceTitle(Request.Form("WebSet_" & A)))
        Next
        For A = 19 To 50
            newstring.Append("|").Append(Strint(Request.Form("WebSet_" & A)))
        Next
        ' Fields 51 and 52 turn "<br />" back into CRLF, and field 52 is also lowercased.
        newstring.Append("|").Append(Replace(ReplaceText(Request.Form("WebSet_51")), "<br />", vbCrLf))
        newstring.Append("|").Append(LCase(Replace(ReplaceText(Request.Form("WebSet_52")), "<br />", vbCrLf)))
        newstring.Append("|").Append(Strint(Request.Form("WebSet_53"))).Append("|").Append(Strint(Request.Form("WebSet_54")))
        ' Fields 56 and 57 come from checkboxes, which completes positions 0 through 57.
        newstring.Append("|").Append(Strint(Request.Form("WebSet_55"))).Append("|").Append(If(WebSet_56.Checked = True, "1", "0")).Append("|").Append(If(WebSet_57.Checked = True, "1", "0"))
        ' Sql keeps growing through the handler and is executed only once, further down.
        Sql = "UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Setup] Set S_WebSetting='" & newstring.ToString & "',S_AuthEmailHtml='" & AdminReplace(Request.Form("AuthEmailHtml")) & "',S_AuthMobileMessage='" & AdminReplace(Request.Form("AuthMobileMessage")) & "',S_Smsid='" & ReplaceTitle(Request.Form("Smsid")) & "',S_SmsPass='" & ReplaceTitle(Request.Form("SmsPass")) & "'"
        newstring.Remove(0, newstring.Length)
        ' VirSet has 19 fields. Fields 0–1, 11–13 and 17–18 are text; the rest are passed through
        ' Strint.
        newstring.Append(ReplaceTitle(Request.Form("VirSet_0"))).Append("|").Append(ReplaceTitle(Request.Form("VirSet_1")))
        For A = 2 To 16
            If A >= 11 And A <= 13 Then
                newstring.Append("|").Append(ReplaceTitle(Request.Form("VirSet_" & A)))
            Else
                newstring.Append("|").Append(Strint(Request.Form("VirSet_" & A)))
            End If
        Next
        newstring.Append("|").Append(ReplaceTitle(Request.Form("VirSet_17")))
        newstring.Append("|").Append(ReplaceTitle(Request.Form("VirSet_18")))
        Sql = Sql & ",S_VirtualStr='" & newstring.ToString & "'"
        newstring.Remove(0, newstring.Length)
        ' The cache still holds the old WebSet values, since it is cleared only at the end. That
        ' lets the new value of field 24 be compared with the old one.
        B = Strint(Request.Form("WebSet_24"))
        If Strint(YTGlobal.GetCache("webset")(24)) > B Then
            ' When the count shrinks, each type-0 row with A_Ads above the new count is passed to
            ' UpDateFile and then deleted. The reader is closed before the DELETE runs.
            Business = DbHelper.ExecuteReader(CommandType.Text, "Select A_Text From [" & ConfigurationManager.AppSettings("TablePrefix") & "Ad] Where A_Type=0 And A_Ads>" & B)
            While Business.Read
                UpDateFile("", Business("A_Text").ToString)
            End While
            Business.Close()
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Ad] Where A_Type=0 And A_Ads>" & B)
            Ad.ClearCache()
        ElseIf B > Strint(YTGlobal.GetCache("webset")(24)) Then
            For Each Item In YTGlobal.LoadCacheList("template").DocumentElement.SelectNodes("template")
                ' When the count grows, one "0|0‖" is appended per added slot. For example, going
                ' from 3 to 5 gives Space(2), which becomes "0|0‖0|0‖".
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Template] Set t_picadsize='" & Item.Attributes("t_picadsize").value & Replace(Space(B - Strint(YTGlobal.GetCache("webset")(24))), " ", "0|0‖") & "' Where T_ID=" & Item.Attributes("t_id").value)
            Next
        End If
        ' Field 26 is handled the same way for type-2 rows and t_dmadsize, except that no
        ' UpDateFile call is made before deleting.
        B = Strint(Request.Form("WebSet_26"))
        If Strint(YTGlobal.GetCache("webset")(26)) > B Then
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Ad] Where A_Type=2 And A_Ads>" & B)
            Ad.ClearCache()
        ElseIf B > Strint(YTGlobal.GetCache("webset")(26)) Then
            For Each Item In YTGlobal.LoadCacheList("template").DocumentElement.SelectNodes("template")
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Template] Set t_dmadsize='" & Item.Attributes("t_dmadsize").value & Replace(Space(B - Strint(YTGlobal.GetCache("webset")(26))), " ", "0|0‖") & "' Where T_ID=" & Item.Attributes("t_id").value)
            Next
        End If
        ' The template XML is regenerated unconditionally, so the size changes above are picked
        ' up.
        DataToXml("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "Template]", "Template", "TemplateList")
        For A = 0 To 12
            newstring.Append(Strint(Request.Form("UserReg_" & A))).Append("|")
        Next
        ' UserReg fields 13 and 14 come from checkboxes. The string ends with a trailing "|".
        newstring.Append(If(UserReg_13.Checked = True, "1", "0")).Append("|")
        newstring.Append(If(UserReg_14.Checked = True, "1", "0")).Append("|")
        Sql = Sql & ",S_UserReg='" & newstring.ToString & "'"
        newstring.Remove(0, newstring.Length)
        For A = 0 To 18
            newstring.Append(Strint(Request.Form("UserSet_" & A))).Append("|")
        Next
        Sql = Sql & ",S_UserSet='" & newstring.ToString & "'"
        newstring.Remove(0, newstring.Length)
        ' ComReg_0 is read from the server control's Text, while ComReg_1 is read from the raw
        ' form post.
        newstring.Append(Strint(ComReg_0.Text)).Append("|").Append(Strint(Request.Form("ComReg_1")))
        Sql = Sql & ",S_ComReg='" & newstring.ToString & "'"
        DbHelper.ExecuteNonQuery(Sql)
        ' The caches are cleared only after the UPDATE, so the next GetCache reloads the saved
        ' values.
        YTGlobal.RemoveCache("comreg")
        YTGlobal.RemoveCache("userreg")
        YTGlobal.RemoveCache("userset")
        YTGlobal.RemoveCache("webset")
        YTGlobal.RemoveCache("virset")
        YTGlobal.RemoveCache("citysetting_0")
        ' The redirect produces a fresh GET, so Page_Load repopulates the form from the new
        ' settings.
        Response.Redirect("Admin_Sysset.aspx")
        Response.End()
    End Sub
End Class
