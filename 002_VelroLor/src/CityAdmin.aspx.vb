Imports System.Data.SqlClient
Imports System.Xml
Imports System.Configuration
Imports System.Web
Imports VelroLor.Comm
Imports VelroLor.Data

Partial Class Admin_CityAdmin
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' CID is the city being edited. It is read from the query string on first load and from the
    ''' hidden C_ID field on postback, so Button1_Click always works on the value restored by
    ''' Page_Load.
    ''' </summary>
    Public CID As Integer
    Public CPID As Integer
    Public CRootID As Integer
    Private CPath As String
    Private CName As String

    ''' <summary>
    ''' On first load this checks login and permission "45", fills both template lists and the ten
    ''' setting boxes for the city. On postback it only restores CID and repeats the permission
    ''' check before the click handler runs.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Node As XmlNode
        Dim NodeList As XmlNodeList
        Dim Xo() As String

        If Not IsPostBack Then
            CID = YTGlobal.Strint(Request.QueryString("CID"))
            YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)
            Admin.CheckLogin(CID, CPath)
            ' Response.End stops the request here, so an unauthorised user gets only the message
            ' and never sees the form.
            If Admin.CheckPermissions("45") = False Then
                Response.Write("您无权管理分站系统设置！")
                Response.End()
            End If
            'load 城市s

            Dim ConXml As XmlDocument = YTGlobal.LoadCacheList("city")

            '模板列表
            NodeList = YTGlobal.LoadCacheList("template").DocumentElement.SelectNodes("template[@t_type='0']")
            ' The "0" entry is added first so that a stored template id of 0 can still be
            ' selected. Only template nodes with t_type='0' are listed after it.
            C_Template.Items.Add(New ListItem("默认上级", "0"))
            C_IndexTemplate.Items.Add(New ListItem("默认上级", "0"))
            For Each Node In NodeList
                C_Template.Items.Add(New ListItem(Node.Attributes("t_name").Value, Node.Attributes("t_id").Value))
                C_IndexTemplate.Items.Add(New ListItem(Node.Attributes("t_name").Value, Node.Attributes("t_id").Value))
            Next
            NodeList = Nothing

            ' With no CID in the query string, the page falls back to the first city node in the
            ' cached list and runs CheckCID again for that city.
            If CID = 0 Then
                CID = YTGlobal.Strint(ConXml.DocumentElement.SelectSingleNode("city").Attributes("c_id").Value)
                YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)
            End If
            ' If no city node has this c_id, Node is Nothing and the attribute reads below fail.
            Node = ConXml.DocumentElement.SelectSingleNode("city[@c_id='" & CID & "']")

            '城市设置
            Xo = Split(Node.Attributes("c_webset").Value & "|||||||||", "|")
            ' c_webset holds ten pipe-separated values. Nine extra pipes are appended before Split
            ' so there are always at least ten items. For example, "a|b" becomes "a|b|||||||||",
            ' which splits into 11 items, leaving Xo(2) to Xo(9) empty.
            C_WebSet_0.Text = Xo(0)
            C_WebSet_1.Text = Xo(1)
            C_WebSet_2.Text = Xo(2)
            C_WebSet_3.Text = Xo(3)
            C_WebSet_4.Text = Xo(4)
            C_WebSet_5.Text = Xo(5)
            C_WebSet_6.Text = Xo(6)
            C_WebSet_7.Text = Xo(7)
            C_WebSet_8.Text = Xo(8)
            C_WebSet_9.Text = Xo(9)
            Xo = Nothing

            ' The stored id must match one of the items added above, or this assignment fails.
            C_Template.SelectedValue = Node.Attributes("c_template").Value
            C_IndexTemplate.SelectedValue = Node.Attributes("c_indextemplate").Value

            Node = Nothing
            ConXml = Nothing
            ' The hidden field carries CID into the postback, because page fields are not kept
            ' between requests.
            C_ID.Value = CID
        Else
            CID = YTGlobal.Strint(C_ID.Value)
            YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)
            Admin.CheckLogin(0, ",0,")
            If Admin.CheckPermissions("45") = False Then
                Response.Write("您无权管理分站系统设置！")
                Response.End()
            End If
        End If
    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Templates As XmlDocument = YTGlobal.LoadCacheList("template")

        ' The template ids are read from the raw form, and these locals hide the dropdown controls
        ' inside this method. Strint turns the posted text into an integer.
        Dim C_Template As Integer = YTGlobal.Strint(Request.Form("C_Template"))
        Dim C_IndexTemplate As Integer = YTGlobal.Strint(Request.Form("C_IndexTemplate"))
        ' A nonzero id must name an existing template with t_type='0'. An id of 0, the default
        ' parent, skips the check.
        If C_Template > 0 AndAlso Templates.DocumentElement.SelectSingleNode("template[@t_id='" & C_Template & "' and @t_type='0']") Is Nothing Then
            Templates = Nothing
            Response.Write("<script>alert('非法提交');history.go(-1);</script>")
            Exit Sub
        End If
        If C_IndexTemplate > 0 AndAlso Templates.DocumentElement.SelectSingleNode("template[@t_id='" & C_IndexTemplate & "' and @t_type='0']") Is Nothing Then
            Templates = Nothing
            Response.Write("<script>alert('非法提交');history.go(-1);</script>")
            Exit Sub
        End If

        ' Each box passes through ReplaceTitle, and the results are joined with "|" in the same
        ' order Page_Load splits them back into the boxes.
        Dim C_WebSet As String = YTGlobal.ReplaceTitle(C_WebSet_0.Text) & "|" & YTGlobal.ReplaceTitle(C_WebSet_1.Text) & "|" & YTGlobal.ReplaceTitle(C_WebSet_2.Text) & "|" & YTGlobal.ReplaceTitle(C_WebSet_3.Text) & "|" & YTGlobal.ReplaceTitle(C_WebSet_4.Text) & "|" & YTGlobal.ReplaceTitle(C_WebSet_5.Text) & "|" & YTGlobal.ReplaceTitle(C_WebSet_6.Text) & "|" & YTGlobal.ReplaceTitle(C_WebSet_7.Text) & "|" & YTGlobal.ReplaceTitle(C_WebSet_8.Text) & "|" & YTGlobal.ReplaceTitle(C_WebSet_9.Text)
        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "City] Set C_Template=" & C_Template & ",C_IndexTemplate=" & C_IndexTemplate & ",C_WebSet='" & C_WebSet & "' Where C_ID=" & CID)

        ' All City rows, ordered by C_OrderID, are handed to DataToXml after the update, so the
        ' regenerated data includes the new settings.
        YTGlobal.DataToXml("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "City] Order By C_OrderID", "City", "CityList")
        '清除city缓存
        Dim myEnumerator As IDictionaryEnumerator
        Dim MyObj As Object, SL As Integer
        ' Every cache entry whose key contains "citysetting" is removed. InStr returns 0 when the
        ' text is absent, so other entries stay.
        myEnumerator = HttpContext.Current.Cache.GetEnumerator()
        While myEnumerator.MoveNext()
            MyObj = myEnumerator.Current
            SL = InStr(MyObj.key, "citysetting")
            If InStr(MyObj.key, "citysetting") > 0 Then
                HttpContext.Current.Cache.Remove(MyObj.key)
            End If
        End While

        ' The referrer is encoded with JavaScriptStringEncode so it fits inside the single-quoted
        ' script string.
        Response.Write("<script>alert('修改成功!');location='" & HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>")
        Response.End()

    End Sub
End Class
