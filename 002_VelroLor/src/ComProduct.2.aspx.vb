Imports System.Configuration
Imports System.Web.UI.WebControls
Imports VelroLor.Data
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Comm.FileHelper
Imports VelroLor.Comm.Ubb

Partial Public Class _UserCenter_ComProduct
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' ID of the product being edited, read from the query string on every request; zero means a
    ''' new product. Button1_Click relies on Page_Load having set this and ComID, which holds
    ''' because Load runs before postback event handlers.
    ''' </summary>
    Public ThisID As Integer
    Public ComID As Integer

    Dim Dt As DataTable

    ''' <summary>
    ''' Runs on every request, postbacks included, so the login check, the shop check and the
    ''' ThisID/ComID setup also guard Button1_Click.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & _
        "login.aspx?Page=" & PageLink("UserCenter/ComProduct.aspx") & "'</script>")

        ' The logged-in user's ID doubles as the shop ID, and every product query below is scoped
        ' by it.
        ComID = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))

        ' A U_ComMark of 0 sends the user to the shop page; Response.End stops the rest of the
        ' page, including any click handler.
        If DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If

        ThisID = Strint(Request.QueryString("ID"))

        If Not IsPostBack Then
            If ThisID > 0 Then
                ' Filtering on both P_ID and P_ComID means an ID owned by another user returns no
                ' row and falls to the Else branch.
                Dt = DbHelper.ExecuteDataset("Select P_Name,P_RanNum,P_CategoryID,P_ComCategoryID,P_Price,P_Specification,P_Text,P_PreviewPic,P_Type,P_Freight,P_Add,P_Ems,P_EmsAdd,P_KuaiDi,P_KuaiDiAdd,P_PingYou,P_PingYouAdd From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where P_ID=" & ThisID & " And P_ComID=" & ComID).Tables(0)

                If Dt.Rows.Count > 0 Then

                    P_Name.Text = Dt.Rows(0).Item("P_Name")
                    P_RanNum.Value = Dt.Rows(0).Item("P_RanNum")
                    P_CategoryID.Value = Dt.Rows(0).Item("P_CategoryID")
                    P_ComCategoryID.Value = Dt.Rows(0).Item("P_ComCategoryID")
                    P_Price.Text = Dt.Rows(0).Item("P_Price")
                    P_Specification.Text = Dt.Rows(0).Item("P_Specification").ToString
                    P_Text.Text = Dt.Rows(0).Item("P_Text").ToString
                    P_PreviewPic.Value = Dt.Rows(0).Item("P_PreviewPic").ToString
                    P_Type.SelectedValue = Dt.Rows(0).Item("P_Type")
                    P_Ems.Text = Dt.Rows(0).Item("P_Ems")
                    P_EmsAdd.Text = Dt.Rows(0).Item("P_EmsAdd")
                    P_KuaiDi.Text = Dt.Rows(0).Item("P_KuaiDi")
                    P_KuaiDiAdd.Text = Dt.Rows(0).Item("P_KuaiDiAdd")
                    P_PingYou.Text = Dt.Rows(0).Item("P_PingYou")
                    P_PingYouAdd.Text = Dt.Rows(0).Item("P_PingYouAdd")
                    P_Add.Text = Dt.Rows(0).Item("P_Add").ToString

                Else
                    ' With no matching row the form is treated as a new product and gets a fresh
                    ' RanNum. This reset only lasts for this request, because on postback ThisID
                    ' is read from the query string again.
                    ThisID = 0
                End If

                Dt.Dispose()
                Dt = Nothing
            End If

            If ThisID = 0 Then
                ' The random number sits in a hidden field and ties a new product to its uploaded
                ' files until it has a P_ID.
                P_RanNum.Value = GetRanNum()
            End If
        End If
    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Dim RanNum As String = ""

        ' When editing, RanNum comes from the stored row rather than the hidden field. Appending
        ' "" turns a missing row (Nothing) into "", which the next check rejects, so an ID owned
        ' by another shop ends here.
        If ThisID > 0 Then
            RanNum = DbHelper.ExecuteScalar(CommandType.Text, "Select P_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where P_ID=" & ThisID & " And P_ComID=" & ComID) & ""
        Else
            RanNum = P_RanNum.Value
        End If

        If RanNum = "" Then
            ShowErr("非法提交！")
            Response.End()
        End If

        Dim proName As String = ReplaceTitle(P_Name.Text)

        If proName = "" Then
            ShowErr("请填写产品名称！")
            Response.End()
        End If

        Dim CategoryPath As String = ""
        Dim CategorySortPath As String = ""
        Dim CategoryID As Integer = Strint(P_CategoryID.Value)
        ' CategoryID is tested after CheckPID, so a zero ID, for example from an unparsable hidden
        ' field, is rejected.
        CheckPID(CategoryID, CategoryPath, , CategorySortPath)

        If CategoryID = 0 Then
            ShowErr("请选择产品分类！")
            Response.End()
        End If

        Dim ComCategoryPath As String = ""
        Dim ComCategorySortPath As String = ""
        Dim ComCategoryID As Integer = Strint(P_ComCategoryID.Value)
        ' No zero check follows this shop-category call, so a zero ComCategoryID is saved as is.
        CheckPID(ComID, ComCategoryID, ComCategoryPath, , ComCategorySortPath, , 0)

        ' Val reads the leading number, so "12kg" gives 12 and "abc" gives 0. The Double result is
        ' then rounded into the Integer.
        Dim Ems As Integer = Val(P_Ems.Text)
        Dim EmsAdd As Integer = Val(P_EmsAdd.Text)

        Dim KuaiDi As Integer = Val(P_KuaiDi.Text)
        Dim KuaiDiAdd As Integer = Val(P_KuaiDiAdd.Text)

        Dim PingYou As Integer = Val(P_PingYou.Text)
        Dim PingYouAdd As Integer = Val(P_PingYouAdd.Text)

        ' A base fee of zero or less turns that shipping method off, so its additional fee is
        ' cleared too. For example, Ems = -5 with EmsAdd = 3 stores 0 and 0.
        If Ems <= 0 Then
            Ems = 0
            EmsAdd = 0
        End If
        If KuaiDi <= 0 Then
            KuaiDi = 0
            KuaiDiAdd = 0
        End If
        If PingYou <= 0 Then
            PingYou = 0
            PingYouAdd = 0
        End If

        ' Clamps negative additional fees for methods whose base fee is positive.
        If EmsAdd < 0 Then EmsAdd = 0
        If KuaiDiAdd < 0 Then KuaiDiAdd = 0
        If PingYouAdd < 0 Then PingYouAdd = 0

        ' Non-numeric input leaves the price at 0. Otherwise FormatNumber rounds to two places
        ' without grouping, so "1234.567" becomes "1234.57" before it is converted to Single.
        Dim Price As Single = 0
        If IsNumeric(P_Price.Text) Then
            Price = FormatNumber(P_Price.Text, 2, TriState.True, TriState.False, TriState.False)
        End If

        ' Quotes are doubled for the SQL literal. The empty check comes after the ubb2html
        ' conversion, so it tests the converted text.
        Dim Text As String = ubb2html(P_Text.Text).ToString.Replace("'", "''")

        If Text = "" Then
            ShowErr("请填写产品简介！")
            Response.End()
        End If

        Dim PreviewPic As String = ExtractionPic(RanNum, ReplaceTitle(P_PreviewPic.Value))

        If ThisID = 0 Then
            DbHelper.ExecuteNonQuery("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & _
                                     "ComProduct] (P_Name,P_RanNum,P_CategoryID,P_CategoryPath,P_ComCategoryID,P_ComCategoryPath,P_Price,P_Specification,P_Text,P_ComID,P_PreviewPic,P_Type,P_Ems,P_EmsAdd,P_KuaiDi,P_KuaiDiAdd,P_PingYou,P_PingYouAdd,P_Add) values ('" & proName & "','" & RanNum.Replace("'", "''") & "'," & CategoryID & ",'" & CategoryPath _
                                     & "'," & ComCategoryID & ",'" & ComCategoryPath _
                                     & "'," & Price & ",'" & ReplaceTitle(P_Specification.Text) & "','" & Text _
                                     & "'," & ComID & ",'" & PreviewPic & "'," & P_Type.SelectedValue _
                                     & "," & Ems & "," & EmsAdd & "," & KuaiDi & "," & KuaiDiAdd & "," & PingYou & "," & PingYouAdd & ",'" & ReplaceTitle(P_Add.Text) & "')")

            Response.Write("<script>alert('添加成功。');location='" & PageLink("ComProduct.aspx") & "';</script>")
        Else
            ' Resets F_DY for every file under this RanNum before the product is saved. The
            ' UpDateFile call at the end then receives the pictures ExtractionPic finds in the new
            ' text and preview.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_DY=0 Where F_RanNum='" & RanNum.Replace("'", "''") & "'")

            ' Filters on P_ID alone; the owner has already been checked by the RanNum lookup that
            ' matched on P_ComID.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Set " & _
                                     "P_Name='" & proName & "',P_CategoryID=" & CategoryID & ",P_CategoryPath='" & CategoryPath & _
                                     "',P_ComCategoryID=" & ComCategoryID & ",P_ComCategoryPath='" & ComCategoryPath & _
                                     "',P_Price=" & Price & ",P_Specification='" & ReplaceTitle(P_Specification.Text) & "',P_Text='" & Text & _
                                     "',P_PreviewPic='" & PreviewPic & "',P_Type=" & P_Type.SelectedValue & ",P_Ems=" & Ems & ",P_EmsAdd=" & EmsAdd & _
                                     ",P_KuaiDi=" & KuaiDi & ",P_KuaiDiAdd=" & KuaiDiAdd & ",P_PingYou=" & PingYou & ",P_PingYouAdd=" & PingYouAdd & ",P_Add='" & ReplaceTitle(P_Add.Text) & "'" & _
                                     " Where P_ID=" & ThisID)

            Response.Write("<script>alert('修改成功。');location='" & PageLink("ComProductList.aspx") & "';</script>")
        End If

        ' Runs for both inserts and edits, after the success script is written. The
        ' comma-separated result from ExtractionPic is rejoined with "|" for UpDateFile.
        UpDateFile(ExtractionPic(RanNum, Text & PreviewPic).Replace(",", "|"), "")
        ' Stops the page from rendering, so only the alert-and-redirect script reaches the
        ' browser.
        Response.End()
    End Sub
End Class
