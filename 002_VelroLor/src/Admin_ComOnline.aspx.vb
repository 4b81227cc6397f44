Imports System.Data
Imports VelroLor.Data
Imports VelroLor.Comm
Imports System.Data.SqlClient
Imports System.Configuration

Partial Public Class Admin_ComOnline
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Maintains a shop's online contact entries (name, O_Uin value and O_Type) in the ComOnline
    ''' table. Page_Load checks access and requires ComID to name an existing user, then either
    ''' dispatches the Act query value to Add, Edit or Del, or, with no Act, binds all of the shop's
    ''' entries to the Repeater. The action methods write no output themselves: each leaves a script
    ''' in Errstr, which Page_Load writes before ending the response. Del and Edit share the O_ID
    ''' array for the split ID list.
    ''' </summary>
    Public ComID As Integer
    Dim Errstr As String
    Dim O_ID() As String
    Dim searchRows() As DataRow
    Dim ThisID As Integer
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Admin.CheckLogin() '检查登陆
        If Not Admin.CheckPermissions("50|51") Then '检查管理权限
            Response.Write("您无权管理商铺！")
            Response.End()
        End If
        ComID = Strint(Request.QueryString("ComID"))
        Navigation.Text = Convert.ToString(DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComName From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID))
        If Navigation.Text = "" Then
            Response.Write("参数错误！")
            Response.End()
        End If
        Dim Act As String
        Act = ReplaceTitle(Request.QueryString("Act")).ToLower()
        ' Any non-empty Act ends the response here; an unrecognised value leaves Errstr unset, so
        ' nothing is written.
        If Act <> "" Then
            Select Case Act
                Case "add"
                    Add()
                Case "edit"
                    Edit()
                Case "del"
                    Del()
            End Select
            O_ID = Nothing
            Response.Write(Errstr)
            Response.End()
        Else
            Dim Dt As DataTable
            Dt = DbHelper.ExecuteDataset("Select O_ID,O_Name,O_Uin,O_Type From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComOnline] Where O_ComID=" & ComID).Tables(0)
            Repeater.DataSource = Dt
            Repeater.DataBind()
            Dt.Dispose()
            Dt = Nothing
        End If
    End Sub
    Sub Del()
        Dim ID As String
        ID = ReplaceTitle(Request.QueryString("O_ID")).Replace(" ", "")
        O_ID = Split(ID, ",")
        ' Each ID piece must give a nonzero Strint result, otherwise nothing is deleted; example:
        ' '4,9' passes, '4,x' fails on its second piece.
        For i As Integer = 0 To UBound(O_ID)
            If Strint(O_ID(i)) = 0 Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
        Next
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComOnline] Where O_ID in(" & ID & ")")
        Errstr = "<script>alert('删除成功!');location='Admin_ComOnline.aspx?ComID=" & ComID & "';</script>"
    End Sub
    Sub Add()
        Dim Title, Uin As String
        Dim T As Short
        Title = ReplaceTitle(Request.Form("O_Name")).Replace("&nbsp;", "")
        Uin = ReplaceTitle(Request.Form("O_Uin"))
        T = (Strint(Request.Form("O_Type")))
        ' A blank name or O_Uin skips the insert without a message; either way the browser is sent
        ' back to the referring page.
        If Title <> "" And Uin <> "" Then
            DbHelper.ExecuteNonQuery("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "ComOnline] (O_Name,O_Uin,O_ComID,O_Type) values ('" & Title.Replace("'", "''") & "','" & Uin.Replace("'", "''") & "'," & ComID & "," & T & ")")
        End If
        Errstr = "<script>location='" & HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
    Sub Edit()
        Dim Title, Uin As String
        Dim T As Integer
        Dim Dt As DataTable
        ' O_ID comes from the form here, unlike Del which reads the query string; each ID selects
        ' its own fields, so '4,9' reads O_Name_4, O_Uin_4 and O_Type_4, then the _9 set.
        O_ID = Split(ReplaceTitle(Request.Form("O_ID")).Replace(" ", ""), ",")
        ' Holds this shop's entries so each posted ID can be checked against them before it is
        ' updated.
        Dt = DbHelper.ExecuteDataset("Select O_ID,O_Name,O_Uin,O_Type From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComOnline] Where O_ComID=" & ComID).Tables(0)
        For i As Integer = 0 To UBound(O_ID)
            ThisID = Strint(O_ID(i))
            Title = ReplaceTitle(Request.Form("O_Name_" & ThisID)).Replace("&nbsp;", "")
            Uin = ReplaceTitle(Request.Form("O_Uin_" & ThisID))
            T = (Strint(Request.Form("O_Type_" & ThisID)))
            If ThisID = 0 OrElse Title = "" OrElse Uin = "" Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            ' An ID not among this shop's entries stops the loop; rows updated in earlier
            ' iterations stay updated, as each UPDATE runs on its own.
            If Dt.Select("O_id=" & ThisID).Length = 0 Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComOnline] Set O_Name='" & Title.Replace("'", "''") & "',O_Uin='" & Uin.Replace("'", "''") & "',O_Type=" & T & " Where O_ID=" & ThisID)
        Next
        Errstr = "<script>alert('恭喜您！修改成功!');location='" & HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
End Class
