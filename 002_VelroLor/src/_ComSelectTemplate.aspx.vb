' Lets a logged-in shop owner pick a shop template from a cached XML list, and optionally buy one.
' Page_Load first reads the user's shop flag, virtual balance, current template ID and its expiry.
' A "buy" request then updates the user row, charges the price and ends the request. Otherwise it
' resets an expired or missing template to the default and fills the public fields the markup
' displays. bindData pages the same templates from the database and relies on YTPage.RecordCount,
' which Page_Load sets from the XML node count.
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Configuration
Imports VelroLor.Data
Imports VelroLor.Comm

Public Class _UserCenter_ComSelectTemplate
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Public fields read by the markup. TemplateID here is the user's current template. Page_Load
    ''' declares a local TemplateID for the requested template, so the field is reached only as
    ''' Me.TemplateID.
    ''' </summary>
    Public TemplateID, UserVirtual, DefaultTemplateID As Integer
    Public TemplateName, StopDate As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/ComSelectTemplate.aspx") & "'</script>")

        Dim xn As XmlNode
        Dim xd As XmlDocument = YTGlobal.LoadCacheList("ComTemplate")
        Dim TemplateID As Integer = Strint(Request.QueryString("ID"))
        Dim Act As String = ReplaceTitle(Request.QueryString("Act")).ToLower
        Dim UserID As Integer = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        Dim vy As Integer
        Dim DefaultTemplateName As String

        ' The default template is the node with c_default='1'. SelectSingleNode takes the first
        ' such node, and the code expects one to exist.
        xn = xd.DocumentElement.SelectSingleNode("comtemplate[@c_default='1']")
        DefaultTemplateID = CInt(xn.Attributes("c_id").Value)
        DefaultTemplateName = xn.Attributes("c_name").Value
        xn = Nothing

        Dim dt As DataTable = DbHelper.ExecuteDataset("Select U_ComMark,U_Virtual,U_ComTemplateID,U_ComTemplateDate From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & UserID).Tables(0)
        ' A U_ComMark of 0 means the shop is not opened yet. Response.End stops the request, so
        ' nothing below runs for such users.
        If dt.Rows(0).Item("U_ComMark") = 0 Then
            dt.Dispose()
            dt = Nothing
            xd = Nothing
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If

        UserVirtual = dt.Rows(0).Item("U_Virtual")
        Me.TemplateID = dt.Rows(0).Item("U_ComTemplateID")
        ' StopDate is stored as yyyy-MM-dd text, and the expiry check below parses it back with
        ' CDate.
        StopDate = Format(dt.Rows(0).Item("U_ComTemplateDate"), "yyyy-MM-dd")
        dt.Dispose()
        dt = Nothing

        If Act = "buy" And TemplateID > 0 Then
            xn = xd.DocumentElement.SelectSingleNode("comtemplate[@c_id='" & TemplateID & "']")
            If xn Is Nothing Then
                xd = Nothing
                ShowErr("参数错误！")
                Response.End()
            End If
            vy = xn.Attributes("c_money").Value
            xn = Nothing
            ' The price in c_money must not exceed the user's virtual balance. For example, a
            ' balance of 30 against a price of 50 ends with the error.
            If UserVirtual < vy Then
                xd = Nothing
                ShowErr("参数错误！")
                Response.End()
            End If
            ' A current ID of 0, or one no longer in the list, counts as the default. This lets
            ' the comparisons below treat "on the default" uniformly.
            If Me.TemplateID = 0 OrElse (Me.TemplateID > 0 AndAlso xd.DocumentElement.SelectSingleNode("comtemplate[@c_id='" & Me.TemplateID & "']") Is Nothing) Then
                Me.TemplateID = DefaultTemplateID
            End If
            xd = Nothing

            ' Choosing the default while already on it needs no update, so the user is redirected.
            If TemplateID = DefaultTemplateID And DefaultTemplateID = Me.TemplateID Then
                Response.Redirect(PageLink("ComEdit.aspx"))
            End If
            ' Same template as current extends the existing expiry by one year. Switching to the
            ' default stores 0, because 0 means default throughout this page. Any other template
            ' is stored with an expiry one year from now.
            If Me.TemplateID = TemplateID Then
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComTemplateDate=DateAdd(yyyy,1,U_ComTemplateDate) Where U_ID=" & UserID)
            ElseIf DefaultTemplateID = TemplateID Then
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComTemplateID=0 Where U_ID=" & UserID)
            Else
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComTemplateID=" & TemplateID & ",U_ComTemplateDate=DateAdd(yyyy,1,getdate()) Where U_ID=" & UserID)
            End If
            ' A free template is only switched, never charged.
            If vy > 0 Then
                VirtualConsume(1, vy, UserID, "模板收费")
            End If

            xd = Nothing
            Response.Write("<script>alert('更换成功。');location='" & PageLink("ComSelectTemplate.aspx") & "';</script>")
            Response.End()
        End If
        If Me.TemplateID > 0 Then
            ' DateDiff counts days from today to the stop date. A stop date three days ago gives
            ' -3, which clears the template in the database and locally. A stop date of today
            ' gives 0 and is kept.
            If DateDiff("d", Today, CDate(StopDate)) < 0 Then
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComTemplateID=0 Where U_ID=" & UserID)
                Me.TemplateID = 0
            End If
        End If
        If Me.TemplateID > 0 Then
            xn = xd.DocumentElement.SelectSingleNode("comtemplate[@c_id='" & Me.TemplateID & "']")
            If Not xn Is Nothing Then
                TemplateName = xn.Attributes("c_name").Value
                xn = Nothing
            Else
                ' A stored template that has left the cached list falls back to the default.
                Me.TemplateID = 0
            End If
        End If
        ' The default is shown with "无限" as its stop date, since it does not expire here.
        If Me.TemplateID = 0 Then
            Me.TemplateID = DefaultTemplateID
            TemplateName = DefaultTemplateName
            StopDate = "无限"
        End If
        YTPage.RecordCount = xd.DocumentElement.SelectNodes("comtemplate").Count
        xd = Nothing
    End Sub

    Sub bindData(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The YT_Page procedure returns one page of templates: default first, then cheapest, then
        ' by ID.
        ComSelectTemplate_Repeater.DataSource = DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", _
            New SqlParameter("@Fieldstr", "C_ID,C_Name,C_Money,C_PreviewPic,C_Default,C_Url"), _
            New SqlParameter("@tblName", "[" & ConfigurationManager.AppSettings("TablePrefix") & "ComTemplate]"), _
            New SqlParameter("@Where", ""), _
            New SqlParameter("@Orderby", " Order By C_Default Desc,C_Money asc,C_ID asc"), _
            New SqlParameter("@pageSize", YTPage.PageSize), _
            New SqlParameter("@page", YTPage.CurrentPageIndex), _
            New SqlParameter("@Counts", YTPage.RecordCount))
        ComSelectTemplate_Repeater.DataBind()
        ' The reader stays open until DataBind has read it, so it is closed only afterwards.
        CType(ComSelectTemplate_Repeater.DataSource, IDataReader).Close()
    End Sub
End Class
