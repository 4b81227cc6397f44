Imports System.Drawing.Drawing2D
Imports System.Data.SqlClient
Imports System.Web
Imports System.Math
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class Admin_ComProduct
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' ThisID is read from the ID query value and ComID from the joined user row; Button1_Click
    ''' relies on both, since Page_Load runs before it on every postback.
    ''' </summary>
    Public ThisID, ComID As Integer
    ''' <summary>
    ''' Dt is only used inside Page_Load, where it is disposed and set to Nothing before the method
    ''' returns.
    ''' </summary>
    Dim Dt As DataTable
    ''' <summary>
    ''' R holds the product's P_RanNum. It keys the UpFile rows and is passed to ExtractionPic when
    ''' saving.
    ''' </summary>
    Dim R As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim UserID As Integer = 0
        Dim UserPath As String = ",0,"
        ' CheckLogin fills UserID and UserPath by reference; neither is used again on this page.
        Call Comm.Admin.CheckLogin(UserID, UserPath)
        ' Without the "50|51" permission a message is written and Response.End stops the request.
        If Not Comm.Admin.CheckPermissions("50|51") Then
            Response.Write("您无权管理商铺！")
            Response.End()
        End If
        ThisID = Comm.YTGlobal.Strint(Request.QueryString("ID"))
        ' Joins User and ComProduct on U_ID=P_ComID, with table names built from the TablePrefix
        ' app setting. A product with no matching user row returns no rows.
        Dt = Data.DbHelper.ExecuteDataset("Select U_ID,U_ComName,P_Name,P_RanNum,P_CategoryID,P_ComCategoryID,P_Price,P_Specification,P_Text,P_PreviewPic,P_Tj,P_Type,P_Add,P_Ems,P_EmsAdd,P_KuaiDi,P_KuaiDiAdd,P_PingYou,P_PingYouAdd From [" & ConfigurationManager.AppSettings("TablePrefix") & "User],[" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where U_ID=P_ComID And P_ID=" & ThisID).Tables(0)
        ' With no row, the request ends here, so Rows(0) below is reached only when a row exists.
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Dt = Nothing
            Response.Write("参数错误！")
            Response.End()
        End If
        ' R and ComID are set on every request, including postbacks, so the save handler sees
        ' current values.
        R = Dt.Rows(0)("P_RanNum")
        ComID = Dt.Rows(0)("U_ID")
        ' Controls are filled only on the first load, so a postback keeps the edited values.
        If Not IsPostBack Then
            P_Name.Text = Dt.Rows(0)("P_Name")
            P_RanNum.Value = Dt.Rows(0)("P_RanNum")
            P_CategoryID.Value = Dt.Rows(0)("P_CategoryID")
            P_ComCategoryID.Value = Dt.Rows(0)("P_ComCategoryID")
            P_Price.Text = Dt.Rows(0)("P_Price")
            P_Specification.Text = Dt.Rows(0)("P_Specification").ToString
            P_Text.Text = Dt.Rows(0)("P_Text").ToString
            P_PreviewPic.Value = Dt.Rows(0)("P_PreviewPic").ToString
            P_Type.SelectedValue = Dt.Rows(0)("P_Type")
            P_Add.Text = Dt.Rows(0)("P_Add").ToString
            P_Ems.Text = Dt.Rows(0)("P_Ems")
            P_EmsAdd.Text = Dt.Rows(0)("P_EmsAdd")
            P_KuaiDi.Text = Dt.Rows(0)("P_KuaiDi")
            P_KuaiDiAdd.Text = Dt.Rows(0)("P_KuaiDiAdd")
            P_PingYou.Text = Dt.Rows(0)("P_PingYou")
            P_PingYouAdd.Text = Dt.Rows(0)("P_PingYouAdd")
            ' Only a stored value of 1 checks the box; any other value leaves it as declared in
            ' the markup.
            If Dt.Rows(0)("P_Tj") = 1 Then
                P_Tj.Checked = True
            End If
        End If
        Dt.Dispose()
        Dt = Nothing
    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Name As String = Comm.YTGlobal.ReplaceTitle(P_Name.Text)
        If Name = "" Then
            Comm.YTGlobal.ShowErr("请填写产品名称！")
            Response.End()
        End If
        Dim cPath As String = ""
        Dim cID, pID, pDepth As Integer
        Dim pPath As String
        pPath = ""
        cID = Comm.YTGlobal.Strint(P_CategoryID.Value)
        ' CheckPID works on cID and the path and depth outputs by reference. A cID of 0 afterward
        ' means no usable category was chosen.
        Comm.YTGlobal.CheckPID(cID, cPath, pID, pPath, pDepth)
        If cID = 0 Then
            Comm.YTGlobal.ShowErr("请选择产品分类！")
            Response.End()
        End If

        Dim cpID, cpPID, cpDepth As Integer
        Dim cpPath, cpPPath As String
        cpPath = ""
        cpPPath = ""
        cpID = Comm.YTGlobal.Strint(P_ComCategoryID.Value)
        ' This overload also takes ComID and a trailing 0. Its cpID result is not checked before
        ' saving.
        Comm.YTGlobal.CheckPID(ComID, cpID, cpPath, cpPID, cpPPath, cpDepth, 0)

        ' Val parses the leading number and the Integer assignment rounds it, so "12.6" gives 13
        ' and "abc" gives 0.
        Dim TmpEms As Integer = Val(P_Ems.Text)
        Dim TmpEmsAdd As Integer = Val(P_EmsAdd.Text)
        Dim TmpKuaiDi As Integer = Val(P_KuaiDi.Text)
        Dim TmpKuaiDiAdd As Integer = Val(P_KuaiDiAdd.Text)
        Dim TmpPingYou As Integer = Val(P_PingYou.Text)
        Dim TmpPingYouAdd As Integer = Val(P_PingYouAdd.Text)
        ' A base fee of 0 or less also zeroes its extra fee: Ems 0 with EmsAdd 5 saves 0 and 0.
        ' The later checks clamp negative extra fees on their own: Ems 10 with EmsAdd -3 saves 10
        ' and 0.
        If TmpEms <= 0 Then
            TmpEms = 0
            TmpEmsAdd = 0
        End If
        If TmpKuaiDi <= 0 Then
            TmpKuaiDi = 0
            TmpKuaiDiAdd = 0
        End If
        If TmpPingYou <= 0 Then
            TmpPingYou = 0
            TmpPingYouAdd = 0
        End If
        If TmpEmsAdd < 0 Then
            TmpEmsAdd = 0
        End If
        If TmpKuaiDiAdd < 0 Then
            TmpKuaiDiAdd = 0
        End If
        If TmpPingYouAdd < 0 Then
            TmpPingYouAdd = 0
        End If

        Dim Price As Single = 0
        ' Rounds to two decimals without digit grouping, so "19.996" becomes 20. Non-numeric input
        ' leaves 0, which is rejected below.
        If IsNumeric(P_Price.Text) Then Price = FormatNumber(P_Price.Text, 2, TriState.True, TriState.False, TriState.False)
        If Price = 0 OrElse Price < 0 Then
            Comm.YTGlobal.ShowErr("请填写价格！")
            Response.End()
        End If

        Dim Text As String
        ' The UBB text is converted to HTML, then single quotes are doubled for the SQL string
        ' literal.
        Text = Comm.Ubb.ubb2html(P_Text.Text).ToString.Replace("'", "''")
        If Text = "" Then
            Comm.YTGlobal.ShowErr("请填写产品简介！")
            Response.End()
        End If

        Dim Pic As String
        Pic = Comm.YTGlobal.ExtractionPic(R, Comm.YTGlobal.ReplaceTitle(P_PreviewPic.Value))

        Dim HT As String
        ' HT is a String holding "1" or "0", concatenated into the update.
        If P_Tj.Checked Then HT = 1 Else HT = 0
        ' F_DY is reset for every UpFile row with this R before the product row is updated.
        Data.DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum='" & R & "'")
        Data.DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Set P_Tj=" & HT & ",P_Name='" & Name & "',P_CategoryID=" & cID & ",P_CategoryPath='" & cPath & "',P_ComCategoryID=" & cpID & ",P_ComCategoryPath='" & cpPath & "',P_Price=" & Price & ",P_Specification='" & Comm.YTGlobal.ReplaceTitle(P_Specification.Text) & "',P_Text='" & Text & "',P_PreviewPic='" & Pic & "',P_Type=" & Comm.YTGlobal.Strint(P_Type.SelectedValue) & ",P_Ems=" & TmpEms & ",P_EmsAdd=" & TmpEmsAdd & ",P_KuaiDi=" & TmpKuaiDi & ",P_KuaiDiAdd=" & TmpKuaiDiAdd & ",P_PingYou=" & TmpPingYou & ",P_PingYouAdd=" & TmpPingYouAdd & ",P_Add='" & Comm.YTGlobal.ReplaceTitle(P_Add.Text) & "' Where P_ID=" & ThisID)
        ' The alert and redirect script is written before the file update, and Response.End then
        ' sends it.
        Response.Write("<script>alert('修改成功。');location='Admin_ComProductList.aspx';</script>")
        ' Pictures found in the text and preview are passed to UpDateFile, with commas changed to
        ' pipes.
        Comm.YTGlobal.UpDateFile(Comm.YTGlobal.ExtractionPic(R, Text & Pic).Replace(",", "|"), "")
        Response.End()
    End Sub
End Class
