Imports System.Web
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.Mail

''' <summary>
''' Shows a single coupon using its company's "Coupons" template. Data labels are filled from the
''' coupon row, and the coupon's popularity rises on each view.
''' </summary>
Public Class _Company_Coupons
    Inherits System.Web.UI.Page
    Dim Dt As DataTable

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		Dim ID As Integer = YTGlobal.Strint(Request.QueryString("ID"))
		' The coupon is looked up by the "ID" query value. When no row matches, a not-found error
		' is shown.
		Dt = DbHelper.ExecuteDataset("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] Where C_ID=" & ID).Tables(0)
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Dt = Nothing
            ComInfo.Clear()
            YTGlobal.ShowErr("优惠券不存在或已被删除！")
        End If
        ' The template is loaded for the company that owns the coupon, taken from the row's
        ' C_ComID.
        ComInfo.ComID = Dt.Rows(0)("C_ComID")
        ComInfo.LoadTemplate("Coupons")
        If ComInfo.Errstr <> "" Then
            Dt.Dispose()
            Dt = Nothing
            Dim Errstr As String = ComInfo.Errstr
            ComInfo.Clear()
            YTGlobal.ShowErr(Errstr)
            Response.End()
        End If
        Dim TemplateArray() As String = Split(ComInfo.TemplateText, "∮")
        Dim Template As String = TemplateArray(0), TemplateHead As String = TemplateArray(1), TemplateList As String = TemplateArray(2), TemplateBottom As String = TemplateArray(3)
        TemplateArray = Nothing
        Dim Label As New Template
        Label.OtherLabelObject = New [Other]
        ' Other keeps its own reference to the table, so clearing the page's field does not take
        ' the row away from the label handler.
        Label.OtherLabelObject.Dt = Dt
        Dt.Dispose() : Dt = Nothing
        Response.Write(Label.ShowTemplate("", YTGlobal.Head(Label, Template, TemplateHead, TemplateList)))
        Response.Write(Label.ShowTemplate("", TemplateBottom))
        Label = Nothing
        ComInfo.Clear()
		' The popularity counter is incremented only after the page has been written.
		DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComCoupons] Set C_Popularity=C_Popularity+1 Where C_ID=" & ID)
	End Sub
    Public Class [Other]
        Public Dt As DataTable
        ''' <summary>
        ''' For "getcouponsdata", A is a column suffix, so "Title" reads column C_Title from the
        ''' single row. Unknown columns produce a not-found message, and other labels are returned
        ''' unchanged.
        ''' </summary>
        Public Function OtherLabel(ByVal L, ByVal A) As String
            OtherLabel = ""
            If L = "getcouponsdata" Then
                If Dt.Columns.Contains("C_" & A) Then
                    OtherLabel = Dt.Rows(0).Item("C_" & A).ToString
                Else
                    OtherLabel = "未找到字段" & Chr(-24144) & A & Chr(-24143)
                End If
            Else
                OtherLabel = L
            End If
        End Function
    End Class
End Class
