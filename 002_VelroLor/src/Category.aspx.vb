' Renders a category page. GetCID fills the category id, path, parent id, name and root id, and
' these are copied onto a Template before output. The "Category" template is split on ∮ into at
' least four parts: the first three go through Head, the fourth through ShowTemplate.
Imports System
Imports System.Web
Imports System.Web.UI
Imports VelroLor.Comm
Imports VelroLor.Comm.YTGlobal

Partial Public Class _Category
	Inherits System.Web.UI.Page

	Protected Sub Page_Load(ByVal sender As [Object], ByVal e As System.EventArgs) Handles Me.Load
		Dim CID As Integer
		Dim CPath As String = ""
		Dim CName As String = ""
		Dim CRootID As Integer
		Dim CPID As Integer
		GetCID(CID, CPath, CPID, CName, CRootID)
		Dim t As New Template()
		Dim strArray As String() = Split(t.LoadTemplate("Category"), "∮")
		If UBound(strArray) < 3 Then
			strArray = Nothing
			t = Nothing
			ShowErr("模板文件错误！")
		End If
		t.CID = CID
		t.CName = CName
		t.CPath = CPath
		t.CPID = CPID
		t.CRootID = CRootID
		Response.Write(Head(t, strArray(0), strArray(1), strArray(2)))
		Response.Write(t.ShowTemplate("", strArray(3)))
		t = Nothing
		strArray = Nothing
	End Sub

End Class
