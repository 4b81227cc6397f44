' Builds the registration page from the "userreg" template. When setting 9 of the cached "userreg"
' settings is positive, it first refuses the request if any user registered from the same IP
' within that many seconds. The template is split on "∮" into head, body, foot and numbered
' sections. When "userreg" setting 0 is "0", section 5 becomes the content. Otherwise settings
' blank optional sections 6–12, which are then substituted into section 3. Head and content are
' both rendered by the template engine, and the nested Other class answers a custom random-number
' label.
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.HttpContext

Partial Public Class _UserCenter_UserReg
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Handles labels the template engine passes on: only "getrannum", in any letter case, returns
    ''' Rannum, and any other label name returns inline red error text naming it.
    ''' </summary>
    Public Class Other
        Public Rannum As String

        Public Function OtherLabel(ByVal L, ByVal A) As String
            Dim OtherStr As String = ""
            Select Case LCase(L)
                Case "getrannum"
                    OtherStr = Rannum
                Case Else
                    OtherStr = "<font color=red>标签" & L & "无效</font>"
            End Select
            Return OtherStr
        End Function

    End Class

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '防止恶意注册
        Dim sqlreg As String
        ' A value of zero or less turns the repeat-registration check off.
        If YTGlobal.Strint(YTGlobal.GetCache("userreg")(9)) > 0 Then
            sqlreg = "Select U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where DateDiff(s,U_RegDate,GetDate())<" & YTGlobal.Strint(YTGlobal.GetCache("userreg")(9)) & " And U_LoginIP=@LoginIP"
            Dim dr As DbDataReader = DbHelper.ExecuteReader(CommandType.Text, sqlreg, New SqlParameter("@LoginIP", YTGlobal.getIP()))
            ' HasRows is captured before Close so the reader is already closed if the error path
            ' ends the response.
            Dim regHasRows As Boolean = dr.HasRows
            dr.Close()
            If regHasRows = True Then
                YTGlobal.ShowErr("同一IP " & YTGlobal.GetCache("userreg")(9) & " 秒内不能重复注册！")
                Response.End()
            End If
        End If
        'End 防止恶意注册

        Dim listtemplet As New VelroLor.Comm.Template
        Dim myhead As String, mybody As String, myfoot As String, mycontent As String
        Dim templetstr As String = listtemplet.LoadTemplate("userreg")
        If templetstr = "" Then
            listtemplet = Nothing
            YTGlobal.ShowErr("模板文件丢失！")
            Response.End()
        End If

        ' When registration is open, the template needs at least 13 sections (indexes 0–12); when
        ' closed, it needs at least 6.
        Dim templetarr() As String = Split(templetstr, "∮")
        templetstr = Nothing

        myhead = templetarr(0) : mybody = templetarr(1) : myfoot = templetarr(2)
        If YTGlobal.GetCache("userreg")(0) = "0" Then
            mycontent = templetarr(5)
        Else
            If YTGlobal.GetCache("userreg")(1) = "0" Then
                templetarr(7) = ""
            End If
            If YTGlobal.GetCache("userreg")(2) = "0" Then
                templetarr(6) = ""
            End If
            ' Section 8 is dropped only when all three settings are "0".
            If YTGlobal.GetCache("userset")(0) = "0" And YTGlobal.GetCache("userreg")(10) = "0" And YTGlobal.GetCache("userreg")(3) = "0" Then
                templetarr(8) = ""
            End If
            If YTGlobal.GetCache("userset")(3) = "0" Then
                templetarr(9) = ""
            End If
            If YTGlobal.GetCache("userset")(6) = "0" Then
                templetarr(10) = ""
            End If
            If YTGlobal.GetCache("userset")(9) = "0" Then
                templetarr(11) = ""
            End If
            If YTGlobal.GetCache("userset")(12) = "0" Then
                templetarr(12) = ""
            End If

            Dim cs As Integer
            ' For example, cs=6 puts section 6 in place of {@html(1)@}, and cs=12 puts section 12
            ' in place of {@html(7)@}. A blanked section therefore just removes its placeholder,
            ' and count -1 replaces every occurrence.
            For cs = 6 To 12
                templetarr(3) = Replace(templetarr(3), "{@html(" & cs - 5 & ")@}", templetarr(cs), 1, -1)
            Next

            mycontent = templetarr(3)
        End If
        templetarr = Nothing
        listtemplet.OtherLabelObject = New Other
        ' Rannum must be set before ShowTemplate runs so the getrannum label resolves during
        ' rendering.
        listtemplet.OtherLabelObject.Rannum = YTGlobal.GetRanNum()
        ' The head, body and foot are written first, then the registration content.
        Response.Write(listtemplet.ShowTemplate("", YTGlobal.Head(listtemplet, myhead, mybody, myfoot)))
        Response.Write(listtemplet.ShowTemplate("", mycontent))
        listtemplet.OtherLabelObject = Nothing
        listtemplet = Nothing
    End Sub

End Class
