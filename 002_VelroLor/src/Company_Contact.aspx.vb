Imports System.Web
Imports VelroLor.Comm

''' <summary>
''' Renders a company's contact page. The company comes from the query or the domain, and the
''' "Contact" template is split on "∮" into page, head, contact and bottom parts. Head and body are
''' written first, then the bottom.
''' </summary>
Public Class _Company_Contact
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		Dim ComID As Integer = YTGlobal.Strint(Request.QueryString("ComID"))
		If ComID=0 Then
			ComID = YTGlobal.DomainToComID()
		End If
		ComInfo.ComID = ComID
		' GetComInfo is not called here, so LoadTemplate's Errstr is the only error check.
		ComInfo.LoadTemplate("Contact")
        If ComInfo.Errstr <> "" Then
			Dim Errstr As String=ComInfo.Errstr
			ComInfo.Clear
			YTGlobal.ShowErr(Errstr)
			Response.End()
		End If
        Dim TemplateArray() As String = Split(ComInfo.TemplateText, "∮")
        Dim Template As String = TemplateArray(0), TemplateHead As String = TemplateArray(1), TemplateContact As String = TemplateArray(2), TemplateBottom As String = TemplateArray(3)
        TemplateArray = Nothing
        Dim Label As New Template
        Response.Write(Label.ShowTemplate("", YTGlobal.Head(Label, Template, TemplateHead, TemplateContact)))
        Response.Write(Label.ShowTemplate("", TemplateBottom))
        Label = Nothing
        ComInfo.Clear()
    End Sub
End Class
