Imports System.Configuration
Imports System.IO
Imports System.Xml
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data.DbHelper
Imports VelroLor.Comm.Admin

Partial Public Class Admin_ComTemplate
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' ThisID is the template being shown or acted on; DefaultID is filled only on the first,
    ''' non-postback load.
    ''' </summary>
    Public ThisID, DefaultID As Integer
    ''' <summary>
    ''' The ComTemplate cache is loaded as each page instance is built, so the click handlers check
    ''' ThisID against the cache as it was at the start of the request.
    ''' </summary>
    Dim XmlDoc As XmlDocument = LoadCacheList("ComTemplate")
    Dim Node As XmlNode
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim i As Integer = 0
        Comm.Admin.CheckLogin(i, ",0,")
        If CheckPermissions("") = False Then Response.Write("您无权管理模板！") : Response.End()
        ' On postback the dropdown's text supplies the ID; otherwise, or when it yields 0, the
        ' query string ID is used.
        ThisID = Strint(ComTemplate.Text)
        If ThisID = 0 Then ThisID = Strint(Request.QueryString("ID"))
        If Not IsPostBack Then
            Node = XmlDoc.DocumentElement.SelectSingleNode("comtemplate[@c_default='1']")
            If Not IsNothing(Node) Then
                DefaultID = Node.Attributes("c_id").Value
                Node = Nothing
            End If
            If ThisID > 0 Then
                ' An ID not found in the cache ends the response with an error message.
                If XmlDoc.DocumentElement.SelectSingleNode("comtemplate[@c_id='" & ThisID & "']") Is Nothing Then Response.Write("参数错误!") : Response.End()
            Else
                ' Without an ID, the current default template is shown.
                ThisID = DefaultID
            End If
            ComTemplate.DataSource = VelroLor.Data.DbHelper.ExecuteDataset("Select C_ID,C_Name From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComTemplate]")
            ComTemplate.DataBind()
            XmlDoc = Nothing
            ComTemplate.SelectedValue = ThisID
            ' When the default template is selected, the buttons to make it the default or to
            ' delete it are hidden.
            If ThisID = DefaultID Then SetDefaultTemplate.Visible = False : DelTemplate.Visible = False
        End If
    End Sub

    Protected Sub DelTemplate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DelTemplate.Click
        ' The c_default='0' filter makes the default template never match, so it cannot be deleted
        ' here.
        Node = XmlDoc.DocumentElement.SelectSingleNode("comtemplate[@c_id='" & ThisID & "' and @c_default='0']")
        If Not Node Is Nothing Then
            ' Removes the template row and its type-2 TemplateData rows, then recursively deletes
            ' its static folder.
            VelroLor.Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComTemplate] Where C_ID=" & ThisID)
            VelroLor.Data.DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "TemplateData] Where D_Type=2 And D_TID=" & ThisID)
            '删除静态包
            Dim ThisFolder As String = Server.MapPath(ConfigurationManager.AppSettings("WebPath") & "Resource/ComTemplate/" & Node.Attributes("c_folder").Value)
            Node = Nothing
            If IO.Directory.Exists(ThisFolder) Then IO.Directory.Delete(ThisFolder, True)
            upCache()
            Response.Write("<script>alert('删除成功!');location='Admin_ComTemplate.aspx';</script>")
        Else
            Response.Write("<script>alert('参数错误！');history.go(-1);</script>")
        End If
        XmlDoc = Nothing
        Response.End()
    End Sub

    Protected Sub SetDefaultTemplate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SetDefaultTemplate.Click
        If XmlDoc.DocumentElement.SelectSingleNode("comtemplate[@c_id='" & ThisID & "']") IsNot Nothing Then
            ' Clearing every current default before setting this one leaves exactly one default;
            ' the chosen template's C_Money is also set to 0.
            VelroLor.Data.DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComTemplate] Set C_Default=0 Where C_Default=1")
            VelroLor.Data.DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComTemplate] Set C_Default=1,C_Money=0 Where C_ID=" & ThisID)
            XmlDoc = Nothing
            upCache()
            Response.Redirect("Admin_ComTemplate.aspx")
        Else
            XmlDoc = Nothing
            Response.Write("<script>alert('参数错误！');history.go(-1);</script>")
        End If
        Response.End()
    End Sub

    ''' <summary>
    ''' Rebuilds the ComTemplate cache from the table, so later requests and their XmlDoc see the
    ''' changes.
    ''' </summary>
    Sub upCache()
        DataToXml("Select C_ID,C_Name,C_Folder,C_Money,C_PreviewPic,C_default From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComTemplate]", "ComTemplate", "ComTemplateList")
    End Sub
End Class
