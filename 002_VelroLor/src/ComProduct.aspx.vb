Imports System.Xml
Imports System.Web
Imports System.Web.UI.Page
Imports System.Web.HttpContext
Imports System.Configuration

''' <summary>
''' Renders the company product page: it loads the default template's ComProduct.HTML, fills it with
''' the current category values and writes the result straight to the response.
''' </summary>
Public Class _ComProduct
    Inherits System.Web.UI.Page
    Dim CID As Integer
    Dim CPath As String = ""
    Dim CPID As Integer
    Dim CName As String = ""
    Dim CRootID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        Dim Mystr() As String
        Dim Ishtml As Boolean = False
        Dim html As Integer
        html = VelroLor.Comm.YTGlobal.Strint(ConfigurationManager.AppSettings("IndexGenerateDate"))
        ' The five page fields are handed to GetCID together and then copied one by one onto the
        ' Template object.
        VelroLor.Comm.YTGlobal.GetCID(CID, CPath, CPID, CName, CRootID)
        Dim TemplateNode As XmlNode
        ' Picks, from the cached template list, the entry marked both as default (t_default='1')
        ' and of type 1; its t_folder attribute names the folder under Resource/ComStyle.
        TemplateNode = VelroLor.Comm.YTGlobal.LoadCacheList("template").DocumentElement.SelectSingleNode("template[@t_default='1' and @t_type='1']")
        If TemplateNode Is Nothing Then
            VelroLor.Comm.YTGlobal.ShowErr("未设置默认模板！")
        End If

        ' The file is split on "∮" and at least four parts are expected, so "a∮b∮c∮d" gives
        ' Mystr(0) to Mystr(3) as a, b, c, d.
        Mystr = Split(VelroLor.Comm.YTGlobal.ReadFile("Resource/ComStyle/" & TemplateNode.Attributes("t_folder").Value & "/ComProduct.HTML"), "∮")
        TemplateNode = Nothing
        If UBound(Mystr) < 3 Then
            Mystr = Nothing
            VelroLor.Comm.YTGlobal.ShowErr("模板文件错误！")
        End If
        Dim Template As VelroLor.Comm.Template
        Template = New VelroLor.Comm.Template
        Template.CID = CID
        Template.CPath = CPath
        Template.CPID = CPID
        Template.CName = CName
        Template.CRootID = CRootID
        ' Parts 0 to 2 go through Head to build the page head, which is put in front of part 3;
        ' the joined text is processed once by ShowTemplate.
        Mystr(3) = Template.ShowTemplate("", VelroLor.Comm.YTGlobal.Head(Template, Mystr(0), Mystr(1), Mystr(2)) & Mystr(3))
        Template = Nothing
        Response.Write(Mystr(3))
        Mystr = Nothing

    End Sub

End Class
