' Renders an embeddable login box and also serves its login and logout actions. With act=login it
' reads the posted user name and password, runs CheckCode first when the userreg flag is on, calls
' Comm.User.UserLogin and ends the response; act=out calls OutLogin and ends the response.
' Otherwise it loads the "embedlogin" template, picks the logged-out or logged-in section by the
' session user ID, and renders it through Template.ShowTemplate. A nested Other object answers
' getuserdata labels, loading the user row once and holding it in Dt until Clear.
Imports System.Data.SqlClient
Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class EmbedLogin
    Inherits System.Web.UI.Page
    Dim UserID As Integer = 0
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim TemplateHTML, TemplateSplit() As String, TemPageTemplates As Template
        If LCase(YTGlobal.ReplaceTitle(Request.QueryString("act"))) = "login" Then
            Call YTGlobal.ChkPost()
            ' Element 4 of the cached userreg setting equal to "1" makes CheckCode run before
            ' credentials are read; the same flag later decides whether template section 1 is
            ' shown.
            If YTGlobal.GetCache("userreg")(4) = "1" Then
                Call YTGlobal.CheckCode()
            End If
            Dim U As String = YTGlobal.ReplaceTitle(Request.Form("UserName")), P As String = YTGlobal.ReplaceTitle(Request.Form("UserPass"))
            ' An empty user name or password ends the response with no output.
            If U = "" OrElse P = "" Then Response.End()
            ' The third argument is a script fragment assigning location to this page's own link.
            Call Comm.User.UserLogin(U, P, "location='" & YTGlobal.PageLink("EmbedLogin.aspx") & "';", False)
            Response.End()
        ElseIf LCase(YTGlobal.ReplaceTitle(Request.QueryString("act"))) = "out" Then
            Call Comm.User.OutLogin("EmbedLogin.aspx")
            Response.End()
        End If

        TemPageTemplates = New Template
        TemplateHTML = TemPageTemplates.LoadTemplate("embedlogin")
        If TemplateHTML = "" Then
            TemPageTemplates = Nothing
            YTGlobal.ShowErr("模板文件丢失！")
        End If
        Response.Write(YTGlobal.Head(TemPageTemplates, "", "", "会员登陆"))
        ' Sections are separated by "∮": 0 is the logged-out view holding a {@html(1)@}
        ' placeholder, 1 is the block put there when the userreg flag is "1", and 2 is the
        ' logged-in view.
        TemplateSplit = Split(TemplateHTML, "∮")
        Call YTGlobal.CheckLogin("")
        ' The session key is the CacheName app setting plus "_UserID"; the code treats 0 as not
        ' logged in.
        UserID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        If UserID = 0 Then
            If YTGlobal.GetCache("userreg")(4) = "1" Then
                TemplateHTML = Replace(TemplateSplit(0), "{@html(1)@}", TemplateSplit(1))
            Else
                TemplateHTML = Replace(TemplateSplit(0), "{@html(1)@}", "")
            End If
        Else
            TemplateHTML = TemplateSplit(2)
        End If
        TemplateSplit = Nothing
        ' The label object gets the current UserID before rendering and is cleared and released
        ' afterwards.
        TemPageTemplates.OtherLabelObject = New Other
        TemPageTemplates.OtherLabelObject.UserID = UserID
        Response.Write(TemPageTemplates.ShowTemplate("", TemplateHTML))
        TemPageTemplates.OtherLabelObject.Clear()
        TemPageTemplates.OtherLabelObject = Nothing
        TemPageTemplates = Nothing
    End Sub
    Public Class Other
        Public Dt As DataTable, UserID As Integer
        ''' <summary>
        ''' For "getuserdata", "username" comes from the cookie, "id" returns UserID, and any other
        ''' A reads column "u_" &amp; A of the user row (A="email" reads u_email). With no matching
        ''' row, for example UserID 0, Decimal and Int32 columns give "0" and other columns "". An
        ''' unknown column gives a message wrapped in the two Chr markers. Any other L is returned
        ''' unchanged.
        ''' </summary>
        Function OtherLabel(ByVal L, ByVal A) As String
            Dim Dtrow As DataRow
            OtherLabel = ""
            If L = "getuserdata" Then
                If A = "username" Then
                    Return YTGlobal.ReplaceTitle(YTGlobal.GetCookies(ConfigurationManager.AppSettings("CacheName"), "UserName"))
                ElseIf A = "id" Then
                    Return UserID
                Else
                    ' The query runs only on the first column lookup; later labels in the same
                    ' render reuse Dt.
                    If Dt Is Nothing Then Dt = DbHelper.ExecuteDataset("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_Mark=1 And U_ID=" & UserID).Tables(0)
                    If Dt.Columns.Contains("u_" & A) Then
                        If Dt.Rows.Count > 0 Then
                            Dtrow = Dt.Rows(0)
                            OtherLabel = Dtrow.Item("u_" & A).ToString
                        Else
                            Select Case Dt.Columns.Item("u_" & A).DataType.FullName.ToLower
                                Case "system.decimal", "system.int32" : OtherLabel = "0"
                            End Select
                        End If
                    Else
                        OtherLabel = "未找到会员字段" & Chr(-24144) & A & Chr(-24143)
                    End If
                End If
            Else
                OtherLabel = L
            End If
        End Function
        ''' <summary>
        ''' Empties and drops the cached table, so a later lookup would query again.
        ''' </summary>
        Public Sub Clear()
            If Not (Me.Dt Is Nothing) Then
                Me.Dt.Clear()
                Me.Dt = Nothing
            End If
        End Sub
    End Class
End Class
