Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Comm.YTGlobal

Partial Public Class Admin_Head
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The greeting starts with the session admin name in bold; the pieces below are appended
        ' and assigned to LoginInfo at the end.
        Dim HTML As String = "<b>" & Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin") & "</b>，您好！ ( "
        WebIndex.NavigateUrl = "../" & PageLink("index.aspx")

        ' A city ID of 0 in Session gets the super-administrator label instead of city names.
        If Strint(Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")) = 0 Then
            HTML &= " 超级管理员("
        Else
            ' The comma-split path leaves element 0 empty, so the loop starts at 1; for ",3,17,"
            ' Arr is {"", "3", "17", ""}, i runs 1 to 3, and the trailing "" finds no node.
            Dim Arr = Split(Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath"), ",")
            Dim XmlDoc = YTGlobal.LoadCacheList("city")
            Dim XmlNode As Xml.XmlNode
            For i As Integer = 1 To UBound(Arr)
                XmlNode = XmlDoc.DocumentElement.SelectSingleNode("city[@c_id='" & Arr(i) & "']")
                If Not XmlNode Is Nothing Then
                    ' The city names are joined with no separator.
                    HTML &= XmlNode.Attributes("c_name").Value
                    XmlNode = Nothing
                End If
            Next
            XmlDoc = Nothing
            Arr = Nothing
        End If
        ' This closes the parenthesis, then appends the last login IP and time from Session.
        HTML &= ") 上次登录IP："
        HTML &= Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_LoginIP")
        HTML &= " 上次登录时间："
        HTML &= Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_LoginDate")
        LoginInfo.Text = HTML
    End Sub

End Class
