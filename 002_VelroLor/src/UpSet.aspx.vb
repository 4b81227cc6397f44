' Lets a logged-in user with the needed permission view and save six settings, kept together as
' one pipe-separated string. On first load the fields are filled from the cached "upset" array.
' Its indices 0 to 5 match the order in which Button1_Click joins the values, so both must change
' together. SelectV relabels the two offset fields to match the corner chosen in UpSet_3, after
' loading and whenever that choice changes.
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Text

Partial Class Admin_UpSet
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Admin.CheckLogin()
        ' Response.End stops the page here, so nothing below runs for a user without permission.
        If Admin.CheckPermissions("") = False Then Response.Write("您无权管理系统设置！") : Response.End()
        If Not IsPostBack Then
            UpSet_0.Text = YTGlobal.GetCache("upset")(0)
            UpSet_1.Text = YTGlobal.GetCache("upset")(1)
            UpSet_2.Text = YTGlobal.GetCache("upset")(2)
            UpSet_3.SelectedValue = YTGlobal.GetCache("upset")(3)
            UpSet_4.Text = YTGlobal.GetCache("upset")(4)
            UpSet_5.Text = YTGlobal.GetCache("upset")(5)
            SelectV()
        End If
    End Sub

    Protected Sub UpSet_3_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UpSet_3.SelectedIndexChanged
        SelectV()
    End Sub

    Sub SelectV()
        Select Case UpSet_3.SelectedValue
            ' Value "0" measures the offsets from the right and top edges; each later case swaps
            ' one edge, so "2" uses left and bottom.
            Case "0"
                UpSet_4_str.Text = "距右"
                UpSet_5_str.Text = "距上"
            Case "1"
                UpSet_4_str.Text = "距左"
                UpSet_5_str.Text = "距上"
            Case "2"
                UpSet_4_str.Text = "距左"
                UpSet_5_str.Text = "距下"
            Case "3"
                UpSet_4_str.Text = "距右"
                UpSet_5_str.Text = "距下"
        End Select
    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim sb As New StringBuilder
        sb.Append(YTGlobal.Strint(UpSet_0.Text)).Append("|")
        sb.Append(YTGlobal.Strint(UpSet_1.Text)).Append("|")
        sb.Append(YTGlobal.ReplaceTitle(UpSet_2.Text)).Append("|")
        sb.Append(YTGlobal.Strint(UpSet_3.SelectedValue)).Append("|")
        sb.Append(YTGlobal.Strint(UpSet_4.Text)).Append("|")
        sb.Append(YTGlobal.Strint(UpSet_5.Text))
        ' Every row of the Setup table gets the joined string; single quotes are doubled because
        ' the value is spliced straight into the SQL text.
        DbHelper.ExecuteNonQuery("UpDate [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Setup] Set S_UpSet='" & sb.ToString().Replace("'", "''") & "'")
        ' Dropping the cached array stops later reads from returning the values just replaced.
        YTGlobal.RemoveCache("upset")
        sb = Nothing
    End Sub
End Class
