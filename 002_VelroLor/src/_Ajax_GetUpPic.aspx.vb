Imports System.Configuration

Public Class _Ajax_GetUpPic
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim ranNum As String = Comm.YTGlobal.ReplaceTitle(Request.QueryString("t"))
        ' An empty t after ReplaceTitle writes nothing and skips the database.
        If ranNum = "" Then Exit Sub

        Dim dRead As System.Data.SqlClient.SqlDataReader = Nothing
        Dim tsb As New System.Text.StringBuilder

        ' All uploaded file names sharing this F_RanNum are returned as a comma-separated list,
        ' such as a.jpg,b.jpg.
        dRead = Data.DbHelper.ExecuteReader(CommandType.Text, "Select F_FileName From [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Where F_RanNum=@RanNum", _
        New System.Data.SqlClient.SqlParameter("@RanNum", ranNum))

        Do While dRead.Read
            tsb.Append(",")
            tsb.Append(dRead(0))
        Loop
        dRead.Close()

        ' Each name was appended after a comma, so Mid drops the leading one; no rows means an
        ' empty response.
        If Not tsb.ToString = "" Then Response.Write(Mid(tsb.ToString, 2))

    End Sub
End Class
