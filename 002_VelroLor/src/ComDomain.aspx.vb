' Lets a shop owner bind, change or clear a custom domain for their shop. Page_Load first checks
' entry 8 of the cached virset array: a negative value turns the feature off, and a positive value
' is a fee. It then loads the user row into the Dt field, which Button1_Click reads later in the
' same request. On submit, a new domain is checked for format and availability and may be charged
' for. The row is then updated with a one-year expiry, and UserDomain.Edit is called.
Imports System.Web
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Configuration
Imports System.Data.SqlClient
Imports VelroLor.Comm
Imports VelroLor.Data
Partial Class _UserCenter_ComDomain
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Filled only on the first load, for the page markup; on postback they keep their defaults.
    ''' </summary>
    Public U_ComDomain As String, U_ComDomainStopDate As String, U_ComDomainMark As Int32, U_Virtual As Int32, VirSet8 As Int32
    Private ComID As Int32
    ''' <summary>
    ''' Loaded in Page_Load on every request, including postbacks, so Button1_Click can compare
    ''' against the stored domain.
    ''' </summary>
    Dim Dt As DataTable

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Below 0 the feature is closed, 0 binds for free, and above 0 is the amount passed to
        ' VirtualConsume.
        VirSet8 = YTGlobal.Strint(YTGlobal.GetCache("virset")(8))
        If VirSet8 < 0 Then
            YTGlobal.ShowErr("域名绑定已关闭！")
            Response.End()
        End If

        YTGlobal.CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & YTGlobal.PageLink("UserCenter/ComDomain.aspx") & "'</script>")

        ComID = YTGlobal.Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        Dt = DbHelper.ExecuteDataset("Select U_ComMark,U_ComDomainMark,U_ComDomain,U_ComDomainStopDate,U_Virtual From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID).Tables(0)
        If Dt.Rows(0)("U_ComMark") = 0 Then
            Dt.Clear()
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & YTGlobal.PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If


        If Not IsPostBack Then
            U_ComDomainMark = Dt.Rows(0)("U_ComDomainMark")
            U_ComDomain = Dt.Rows(0)("U_ComDomain").ToString
            U_ComDomainStopDate = Dt.Rows(0)("U_ComDomainStopDate").ToString
            U_Virtual = Dt.Rows(0)("U_Virtual")
            Dt.Clear()
            ComDomain.Text = U_ComDomain
        End If
    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Domain As String = LCase(YTGlobal.ReplaceTitle(ComDomain.Text))
        ' The entered domain is lowercased and compared with the stored value as it is; a match
        ' changes nothing.
        If Domain = Dt.Rows(0)("U_ComDomain").ToString Then
            Dt.Clear()
            Exit Sub
        End If

        ' An empty domain skips validation and any charge, and the update below stores it,
        ' clearing the binding.
        If Domain <> "" Then
            If Not YTGlobal.isdomain(Domain) Then
                Dt.Clear()
                YTGlobal.ShowErr("域名不合法！")
                Response.End()
            End If


            If Not _Ajax_CheckDomain.CheckDomain(Domain, "") Then
                Dt.Clear()
                YTGlobal.ShowErr("域名已被占用！")
                Response.End()
            End If

            If VirSet8 > 0 Then
                ' A fee is charged only when no domain was bound before or U_ComDomainMark is 1.
                If Dt.Rows(0)("U_ComDomain").ToString = "" OrElse Dt.Rows(0)("U_ComDomainMark") = 1 Then
                    YTGlobal.VirtualConsume(1, VirSet8, ComID, "域名绑定收费")
                End If
            End If
        End If


        ' The expiry is set one year after the database server's current time, and U_ComDomainMark
        ' is reset to 0.
        Using Dr As SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, "UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Set U_ComDomain=@Domain,U_ComDomainStopDate=DateAdd(yyyy,1,getdate()),U_ComDomainMark=0 Where U_ID=" & ComID, _
                                                           New SqlParameter("@Domain", Domain))
        End Using
        UserDomain.Edit(ComID, Domain)
        Response.Write("<script>alert('修改成功！');location='ComDomain.aspx';</script>")
        Dt.Clear()
    End Sub
End Class
