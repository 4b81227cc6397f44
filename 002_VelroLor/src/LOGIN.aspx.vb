Imports VelroLor.Comm
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class _LOGIN
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' act=out logs out toward index.aspx, and act=login processes the posted form; both then
        ' end the response. Any other value falls through to render the login form.
        Select Case LCase(ReplaceTitle(Request.QueryString("act")))
            Case "out"
                VelroLor.Comm.User.OutLogin("index.aspx")
                Response.End()
            Case "login"
                ChkPost()
                ' When the fifth userreg cache entry is "1", the verification code is checked here
                ' and its input markup is placed in the form further down.
                If GetCache("userreg")(4) = "1" Then CheckCode()
                Dim un, up, gotoUrl As String
                un = ReplaceTitle(Request.Form("UserName"))
                up = ReplaceTitle(Request.Form("UserPass"))
                If un = "" OrElse up = "" Then
                    Response.End()
                End If
                ' The post-login script is chosen from the lowercased referrer. Text after "page="
                ' becomes the location target unless it has a non-web scheme. A referrer
                ' containing "alertlogin" calls the parent frame's callback. Every other case goes
                ' to the user center.
                gotoUrl = LCase(Request.ServerVariables("HTTP_REFERER"))
                If InStr(gotoUrl, "page=") Then
                    Dim target As String = Mid(gotoUrl, InStr(gotoUrl, "page=") + 5)
                    If HasNonWebScheme(target) Then
                        gotoUrl = "location='" & PageLink("UserCenter/Index.aspx") & "';"
                    Else
                        ' The target is escaped because it is embedded inside a single-quoted
                        ' script string.
                        gotoUrl = "location='" & JsString(target) & "';"
                    End If
                ElseIf InStr(gotoUrl, "alertlogin") Then
                    gotoUrl = "parent.AlertLoginReturn(1);"
                Else
                    gotoUrl = "location='" & PageLink("UserCenter/Index.aspx") & "';"
                End If
                VelroLor.Comm.User.UserLogin(un, up, gotoUrl, False)
                Response.End()
        End Select

        Dim Template As New Template
        Dim TemplateArray() As String
        TemplateArray = Split(Template.LoadTemplate("login"), "∮")
        ' Exactly five sections are expected, and section 4 is the code-input markup that replaces
        ' {@html(1)@}.
        If UBound(TemplateArray) <> 4 Then
            TemplateArray = Nothing
            ShowErr("模板文件错误！")
            Response.End()
        End If
        If GetCache("userreg")(4) = "1" Then
            TemplateArray(3) = Replace(TemplateArray(3), "{@html(1)@}", TemplateArray(4))
        Else
            TemplateArray(3) = Replace(TemplateArray(3), "{@html(1)@}", "")
        End If
        Dim header As String = TemplateArray(0)
        Dim leftside As String = TemplateArray(1)
        Dim footer As String = TemplateArray(2)
        Dim IndexContent As String = TemplateArray(3)
        TemplateArray = Nothing
        Response.Write(Template.ShowTemplate("", Head(Template, header, leftside, footer)))
        Response.Write(Template.ShowTemplate("", IndexContent))
        Template = Nothing
    End Sub

    ''' <summary>
    ''' Characters 0x00 to 0x20 are removed before the scheme is matched, so "java script:x" is read
    ''' as scheme "javascript". The function returns True only for a scheme other than http or
    ''' https; relative paths return False.
    ''' </summary>
    Private Shared Function HasNonWebScheme(ByVal url As String) As Boolean
        Dim probe As String = System.Text.RegularExpressions.Regex.Replace(LCase(url), "[\x00-\x20]", "")
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(probe, "^([a-z][a-z0-9+.\-]*):")
        If Not m.Success Then Return False
        Return m.Groups(1).Value <> "http" AndAlso m.Groups(1).Value <> "https"
    End Function

    Private Shared Function JsString(ByVal value As String) As String
        Dim sb As New System.Text.StringBuilder
        For Each c As Char In value
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case "'"c
                    sb.Append("\'")
                Case """"c
                    sb.Append("\""")
                Case Else
                    If AscW(c) < 32 OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c OrElse AscW(c) = &H2028 OrElse AscW(c) = &H2029 Then
                        sb.Append("\u").Append(AscW(c).ToString("x4"))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

End Class
