' Loads the introduction text of the template whose ID comes from the query string into Str for
' the markup. Appending "" turns a missing row into an empty string.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Configuration
Imports VelroLor.Data
Imports VelroLor.Comm

Public Class _ComTemplateIntroduction
    Inherits System.Web.UI.Page

    Public Str As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ID As Integer = Strint(Request.QueryString("ID"))

        Str = DbHelper.ExecuteScalar(CommandType.Text, "Select C_Text From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComTemplate] Where C_ID=" & ID) & ""
    End Sub
End Class
