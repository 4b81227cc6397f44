Imports System.Web.UI.WebControls
Imports System
Public Class _UserCenter_UserMaster
    Inherits System.Web.UI.MasterPage
#Region ""
    Protected WithEvents ContentPlaceHolder1 As ContentPlaceHolder
    Public TF As New Comm.Template
#End Region
    ''' <summary>
    ''' Every page that uses this master gets the fixed user-center browser title on load.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Page.Title = "会员中心"
    End Sub

End Class
