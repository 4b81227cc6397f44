Imports System.Data.SqlClient
Partial Class _UserCenter_ComMaster
    Inherits System.Web.UI.MasterPage
 
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Each page under this master gets this fixed title when it loads.
        Page.Title = "商铺中心"
    End Sub
End Class
