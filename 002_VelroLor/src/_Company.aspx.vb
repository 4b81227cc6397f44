Imports VelroLor.Comm
Imports VelroLor.Data

Public Class _Company
    Inherits System.Web.UI.Page
    Dim CID As Integer, CPath As String = "", CPID As Integer, CName As String = "", CRootID As Integer
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim TemplateSplit() As String
        Dim IndexGenerate As Boolean = False
        Dim IndexGenerateDate As Integer
        IndexGenerateDate = YTGlobal.Strint(System.Configuration.ConfigurationManager.AppSettings("IndexGenerateDate")) '生成时间
        YTGlobal.GetCID(CID, CPath, CPID, CName, CRootID)

        ' This uses the same default-template lookup as the company list, but reads Company.HTML,
        ' which needs at least four "∮" sections.
        Dim T As Xml.XmlNode = YTGlobal.LoadCacheList("template").DocumentElement.SelectSingleNode("template[@t_default='1' and @t_type='1']")
        If T Is Nothing Then YTGlobal.ShowErr("未设置默认模板！")
        TemplateSplit = Split(YTGlobal.ReadFile("Resource/ComStyle/" & T.Attributes("t_folder").Value & "/Company.HTML"), "∮")
        T = Nothing
        If UBound(TemplateSplit) < 3 Then
            TemplateSplit = Nothing
            YTGlobal.ShowErr("模板文件错误！")
        End If

        Dim Templates As New Template
        Templates.CID = CID
        Templates.CPath = CPath
        Templates.CPID = CPID
        Templates.CName = CName
        Templates.CRootID = CRootID
        ' Sections 0 to 2 are combined by YTGlobal.Head, and section 3 is appended. The whole
        ' string is rendered in one ShowTemplate call and stored back in section 3 before it is
        ' written.
        TemplateSplit(3) = Templates.ShowTemplate("", YTGlobal.Head(Templates, TemplateSplit(0), TemplateSplit(1), TemplateSplit(2)) & TemplateSplit(3))
        Templates = Nothing
        Response.Write(TemplateSplit(3))
        TemplateSplit = Nothing
    End Sub
End Class
