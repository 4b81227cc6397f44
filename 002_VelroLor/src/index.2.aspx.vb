' Renders a company's home page from its index template by writing the head and body parts, then
' adds one to the U_ComPopularity counter of the user row whose U_ID equals the company id.
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Configuration
Public Class _Company_Index
    Inherits System.Web.UI.Page

Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Dim ComID As Integer = YTGlobal.Strint(Request.QueryString("ComID"))
    If ComID = 0 Then
        ComID = YTGlobal.DomainToComID
    End If
    ComInfo.ComID = ComID
    ComInfo.LoadTemplate("index")
    If ComInfo.Errstr <> "" Then
        Dim tmpstr As String = ComInfo.Errstr
        ComInfo.Clear()
        YTGlobal.ShowErr(tmpstr)
        Response.End()
    End If
    ' Only parts 0 to 3 of the ∮-separated template are used: head, title, keywords and body.
    Dim TemplateArr() As String = Split(ComInfo.TemplateText, "∮")

    Dim Head As String = TemplateArr(0)
    Dim HeadTitle As String = TemplateArr(1)
    Dim HeadKeyWords As String = TemplateArr(2)
    Dim Body As String = TemplateArr(3)
    TemplateArr = Nothing
    Dim MyTemplate As New Template
    Response.Write(MyTemplate.ShowTemplate("", YTGlobal.Head(MyTemplate, Head, HeadTitle, HeadKeyWords)))
    Response.Write(MyTemplate.ShowTemplate("", Body))
    MyTemplate = Nothing
	ComInfo.Clear()
	' The counter update runs only after the page has been written and the error check has passed.
	DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComPopularity=U_ComPopularity+1 Where U_ID=" & ComID)
 End Sub
End Class
