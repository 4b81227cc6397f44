' Renders the "web" template page for an optional category chosen by the WID query value. That
' category's path, parent, name and root id are read from the cached webcategory XML list. The
' site category values come from YTGlobal.GetCID. Both sets are handed to a Template object before
' its head and foot parts are written to the response, and the nested Other class resolves the W
' labels for the template.
Imports System.Xml
Imports VelroLor.Comm

Public Class _WEB : Inherits System.Web.UI.Page
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim CID As Integer = -1
        Dim CPath As String = ""
        Dim CName As String = ""
        Dim CPID, CRootID As Integer
        Call YTGlobal.GetCID(CID, CPath, CPID, CName, CRootID)
        Dim WID As Integer = VelroLor.Comm.YTGlobal.Strint(Request.QueryString("WID"))
        Dim WName As String = ""
        Dim WPath As String = ""
        Dim WPID, WRootID As Integer
        ' An id of 0 or below skips the lookup and leaves the W values at empty strings and 0. An
        ' id with no matching node is reset to 0, so the template never sees an unknown id.
        If WID > 0 Then
            Dim Node As XmlNode = YTGlobal.LoadCacheList("webcategory").DocumentElement.SelectSingleNode("webcategory[@t_id='" & WID & "']")
            If Not Node Is Nothing Then
                WPath = Node.Attributes("t_path").Value
                WPID = CInt(Node.Attributes("t_pid").Value)
                WName = Node.Attributes("t_name").Value
                WRootID = CInt(Node.Attributes("t_rootid").Value)
                Node = Nothing
            Else
                WID = 0
            End If
        End If
        Dim TemplateMain As Template = New Template()
        Dim GetTemplate As String = TemplateMain.LoadTemplate("web")

        Dim ArrTemplate() As String = Split(GetTemplate, "∮")
        ' The template must split on "∮" into at least four parts: title, style, head and foot. A
        ' template with only two separators gives UBound 2 and stops with an error, while any
        ' parts beyond the fourth are ignored.
        If UBound(ArrTemplate) < 3 Then
            ArrTemplate = Nothing
            TemplateMain = Nothing
            YTGlobal.ShowErr("模板文件错误！")
            Exit Sub
        End If
        Dim ptitle, pstyle, phead, pfoot As String
        ptitle = ArrTemplate(0)
        pstyle = ArrTemplate(1)
        phead = ArrTemplate(2)
        pfoot = ArrTemplate(3)
        ArrTemplate = Nothing
        TemplateMain.OtherLabelObject = New Other()
        TemplateMain.OtherLabelObject.Wid = WID
        TemplateMain.OtherLabelObject.WPid = WPID
        TemplateMain.OtherLabelObject.WRootID = WRootID
        TemplateMain.OtherLabelObject.WName = WName
        TemplateMain.OtherLabelObject.WPath = WPath
        TemplateMain.CID = CID
        TemplateMain.CPath = CPath
        TemplateMain.CPID = CPID
        TemplateMain.CName = CName
        TemplateMain.CRootID = CRootID
        Response.Write(TemplateMain.ShowTemplate("", YTGlobal.Head(TemplateMain, ptitle, pstyle, phead)))
        Response.Write(TemplateMain.ShowTemplate("", pfoot))
        TemplateMain.OtherLabelObject = Nothing
        TemplateMain = Nothing
    End Sub
    Public Class Other
        Public Wid, WPid, WRootID As Integer
        Public WName, WPath As String
        ''' <summary>
        ''' Matches the label name case-insensitively, so "WName" and "wname" both give WName.
        ''' Integer fields become text, so a Wid of 5 returns "5". Any other name, wpath included,
        ''' comes back unchanged.
        ''' </summary>
        Public Function OtherLabel(ByVal L As String, ByVal A As String) As String
            Dim temp As String
            Select Case LCase(L)
                Case "wid" : temp = Wid
                Case "wpid" : temp = WPid
                Case "wname" : temp = WName
                Case "wrootid" : temp = WRootID
                Case Else : temp = L
            End Select
            OtherLabel = temp
        End Function
    End Class
End Class
