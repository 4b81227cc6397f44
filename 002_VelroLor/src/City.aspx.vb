' Renders the city page from the "city" template split on ∮: parts 0–2 go through Head and part 3
' through ShowTemplate, with no category values set on the Template.
Imports System
Imports System.Web
Imports System.Web.UI
Imports VelroLor.Comm
Imports VelroLor.Comm.YTGlobal

Partial Public Class _City
	Inherits System.Web.UI.Page

	Protected Sub Page_Load(ByVal sender As [Object], ByVal e As System.EventArgs) Handles Me.Load
		Dim t As New Template()
		Dim strArray As String() = Split(t.LoadTemplate("city"), "∮")
		If UBound(strArray) < 3 Then
			strArray = Nothing
			ShowErr("模板文件错误！")
		End If
		Response.Write(Head(t, strArray(0), strArray(1), strArray(2)))
		Response.Write(t.ShowTemplate("", strArray(3)))
		t = Nothing
		strArray = Nothing
	End Sub


End Class
