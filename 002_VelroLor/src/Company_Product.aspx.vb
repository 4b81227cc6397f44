Imports System.Configuration
Imports VelroLor.Comm

Public Class _Company_Product
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds the product row between loading and handing it to the label handler.
    ''' </summary>
    Private Dt As System.Data.DataTable
    ''' <summary>
    ''' Loads one product by ID, renders its template, then adds one to P_Popularity after the page
    ''' output has been written.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Dim ID As Integer = YTGlobal.Strint(Request.QueryString("ID"))
        Dim Head, NowData, CFP, Foot, Skin As String
        Dim TA() As String, Template_Show As Template
        ' The ID goes through Strint before being joined into the query, which fetches every
        ' column of the matching product.
        Dt = Data.DbHelper.ExecuteDataset("Select * From [" + ConfigurationManager.AppSettings("TablePrefix") + "ComProduct] Where P_ID=" & ID).Tables(0)
        ' No matching row sends the not-found message through ShowErr.
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Dt = Nothing
            VelroLor.Comm.ComInfo.Clear()
            VelroLor.Comm.YTGlobal.ShowErr("产品不存在或已被删除！")
        End If
        '------------取模板-----------------
        VelroLor.Comm.ComInfo.ComID = Dt.Rows(0)("P_ComID")
        ' The company whose template is loaded comes from the product row's P_ComID, not from the
        ' query string.
        VelroLor.Comm.ComInfo.LoadTemplate("Product")
        If VelroLor.Comm.ComInfo.Errstr <> "" Then
            Dt.Dispose()
            Dt = Nothing
            Skin = VelroLor.Comm.ComInfo.Errstr
            VelroLor.Comm.ComInfo.Clear()
            VelroLor.Comm.YTGlobal.ShowErr(Skin)
            Response.End()
        End If
        ' Only segments 0 to 3 are read here: head, current-data block, CFP and foot.
        TA = Split(VelroLor.Comm.ComInfo.TemplateText, "∮")
        Head = TA(0)
        NowData = TA(1)
        CFP = TA(2)
        Foot = TA(3)
        TA = Nothing
        Template_Show = New Template
        Template_Show.OtherLabelObject = New Other
        Template_Show.OtherLabelObject.Dt = Dt
        Dt.Dispose()
        Dt = Nothing
        Response.Write(Template_Show.ShowTemplate("", YTGlobal.Head(Template_Show, Head, NowData, CFP)))
        Response.Write(Template_Show.ShowTemplate("", Foot))
        Template_Show.OtherLabelObject.Dt.Dispose()
        Template_Show.OtherLabelObject.Dt = Nothing
        Template_Show.OtherLabelObject = Nothing
        Template_Show = Nothing
        VelroLor.Comm.ComInfo.Clear()
        '-------增加浏览次数------------
        Data.DbHelper.ExecuteNonQuery("UpDate [" + ConfigurationManager.AppSettings("TablePrefix") + "ComProduct] Set P_Popularity=P_Popularity+1 Where P_ID=" & ID)
    End Sub
    Public Class Other
        Public Dt As System.Data.DataTable
        ''' <summary>
        ''' getproductdata maps a bare field name to its prefixed column: A = "Name" reads P_Name
        ''' from the only row, and DataColumnCollection.Contains ignores case; an unknown field
        ''' yields a "not found" message, and other labels return the label itself.
        ''' </summary>
        Public Function OtherLabel(ByVal L As Object, ByVal A As Object) As String
            Dim OneStr As String = ""
            Select Case L
                Case "getproductdata"
                    If Dt.Columns.Contains("P_" & A) = True Then
                        OneStr = Dt.Rows(0).Item("P_" & A).ToString()
                    Else
                        OneStr = "未找到字段" & Chr(-24144) & A & Chr(-24143)
                    End If
                Case Else
                    OneStr = L
            End Select
            Return OneStr
        End Function
    End Class
End Class
