' Edits the verification question and answer lists, which are kept in one Setup column as the
' questions, a "‖" separator, then the answers, with each list split by "∮". On first load the
' stored text is split into the two text boxes, with "∮" shown as "|". On save, a full-width "｜"
' typed between entries becomes "∮". The two lists must have the same number of entries before the
' column is rewritten.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports VelroLor.Comm
Imports VelroLor.Data
Partial Class Admin_Verifyqa
    Inherits System.Web.UI.Page

    Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Admin.CheckLogin()
        If Not Admin.CheckPermissions() Then
            Response.Write("您无权管理验证问答！")
            Response.End()
            Exit Sub
        End If
        If Not IsPostBack Then
            Dim tempstr As String = DbHelper.ExecuteScalar(CommandType.Text, "Select S_VerifyQA From [" & ConfigurationManager.AppSettings("TablePrefix") & "Setup]").ToString.Replace("∮", "|")
            If tempstr <> "" Then
                Dim arr() As String = Split(tempstr, "‖")
                Question.Text = arr(0)
                Answer.Text = arr(1)
                arr = Nothing
            End If
        End If
    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Dim qstr As String = YTGlobal.ReplaceTitle(Question.Text).Replace("｜", "∮")
        Dim astr As String = YTGlobal.ReplaceTitle(Answer.Text).Replace("｜", "∮")
        Dim qarr As Array = Split(qstr, "∮")
        Dim aarr As Array = Split(astr, "∮")
        ' For example, questions "a｜b" and answers "x" give bounds 1 and 0, so the admin is sent
        ' back with an alert.
        If UBound(qarr) <> UBound(aarr) Then
            Response.Write("<script>alert('问题与答案数量不一致！');history.go(-1);</script>")
            Response.End()
        End If
        ' There is no Where clause, so every Setup row receives the value.
        DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Setup] Set S_VerifyQA='" & qstr.Replace("'", "''") & "‖" & astr.Replace("'", "''") & "'")
        Response.Redirect("Admin_VerifyQA.aspx")
        Response.End()
    End Sub
End Class
