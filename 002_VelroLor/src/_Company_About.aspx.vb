Imports System.Data
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class _Company_About
    Inherits System.Web.UI.Page
    Private Dt As DataTable

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Sql, errstr As String, i, ID, AID As Integer
        Dim t() As String, Template_Head, Template_Content As String, Template_List As String, Template_Bottom As String

        ' The company comes from ComID. When that is 0, it is resolved from the request's domain
        ' by YTGlobal.DomainToComID.
        AID = YTGlobal.Strint(Request.QueryString("ComID"))

        ID = YTGlobal.Strint(Request.QueryString("ID")) '简介ID
        ' An about entry is loaded only when ID is positive. A missing row clears ComInfo and
        ' shows an error.
        If ID > 0 Then
            Sql = "Select * From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComAbout] Where A_ID=" & ID
            Dt = DbHelper.ExecuteDataset(Sql).Tables(0)
            If Dt.Rows.Count = 0 Then
                Dt.Dispose()
                Dt = Nothing
                ComInfo.Clear()
                YTGlobal.ShowErr("简介不存在或已被删除！")
            End If
        End If

        If AID = 0 Then
            AID = YTGlobal.DomainToComID '将域名转换为公司ID
        End If

        ComInfo.ComID = AID
        ' ComInfo loads the company's "About" template. Any error text clears ComInfo and is shown
        ' instead of the page.
        ComInfo.LoadTemplate("About")
        If ComInfo.Errstr <> "" Then
            errstr = ComInfo.Errstr
            ComInfo.Clear()
            YTGlobal.ShowErr(errstr)
            Response.End()
        End If
        ' The template is split on "∮" into head, content, list and bottom sections. The first
        ' three are combined by YTGlobal.Head and the bottom is rendered separately.
        t = Split(ComInfo.TemplateText, "∮")
        Template_Head = t(0)
        Template_Content = t(1)
        Template_List = t(2)
        Template_Bottom = t(3)
        t = Nothing

        Dim Templates As New Template
        Templates.OtherLabelObject = New Other
        ' The about row reaches the label object only when ID is positive. Without it,
        ' getaboutdata renders as an empty string.
        If ID > 0 Then
            Templates.OtherLabelObject.Dt = Dt
            Dt.Dispose()
            Dt = Nothing
        End If
        Response.Write(Templates.ShowTemplate("", YTGlobal.Head(Templates, Template_Head, Template_Content, Template_List)))
        Response.Write(Templates.ShowTemplate("", Template_Bottom))
        If Templates.OtherLabelObject.Dt IsNot Nothing Then
            Templates.OtherLabelObject.Dt.Dispose()
        End If
        Templates.OtherLabelObject = Nothing
        ComInfo.Clear()
    End Sub
    Public Class Other
        Public Dt As DataTable 'rs
        ''' <summary>
        ''' For getaboutdata, A names a column without its "A_" prefix; for example, A="Title" reads
        ''' A_Title from the first row. An unknown column returns a not-found message, and any other
        ''' label returns its name.
        ''' </summary>
        Public Function OtherLabel(ByVal L, ByVal A) As String
            OtherLabel = ""
            Select Case LCase(L)
                Case "getaboutdata" '获取简介页里的字段
                    If Dt IsNot Nothing Then
                        If Dt.Columns.Contains("A_" & A) Then
                            Return Dt.Rows(0).Item("A_" & A).ToString
                        End If
                        Return "未找到字段" & Chr(-24144) & A & Chr(-24143)
                    End If
                Case Else
                    Return L
            End Select
        End Function
    End Class
End Class
