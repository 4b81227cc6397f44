Imports VelroLor.Comm

Public Class _ADMIN_INDEX
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Only the login check runs before the shell is written, using CID 0 and the root path ',0,'.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim CID As Integer = 0
        Dim CPath As String = ",0,"
        Admin.CheckLogin(CID, CPath)
        Page_Init()
    End Sub

    ''' <summary>
    ''' Writes the admin shell straight to the response as a full-size table. It holds a 73-pixel
    ''' top frame with Admin_Head.aspx, a 200-pixel left frame with Admin_Left.aspx, an 8-pixel
    ''' divider cell and a scrolling right frame with Admin_Main.aspx. The frames are named top,
    ''' frmleft and frmright.
    ''' </summary>
    Sub Page_Init()
        Response.Write("<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCr)
        Response.Write("<head>" & vbCr)
        Response.Write("<meta http-equiv=""Content-Type"" content=""text/html; charset=gb2312"" />" & vbCr)
        ' The title starts with the first item of the cached webset list.
        Response.Write("<title>" & YTGlobal.GetCache("webset")(0) & " - 后台管理系统</title>" & vbCr)
        Response.Write("<LINK rel=""stylesheet"" type=""text/css"" href=""Css/style.css""> " & vbCr)
        Response.Write("</head>" & vbCr)
        ' scroll=no keeps the shell itself from scrolling; only the right frame is set to scroll.
        Response.Write("<body style=""MARGIN: 0px"" scroll=no>" & vbCr)
        Response.Write("<table width=""100%"" height=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"">" & vbCr)
        Response.Write("  <tr>" & vbCr)
        Response.Write("    <td colspan=""3"" valign=""top"" height=""73""><iframe frameborder=""0"" id=""top"" name=""top"" scrolling=""no"" src=""Admin_Head.aspx"" style=""height: 100%; visibility: inherit;width: 100%;""></iframe></td>" & vbCr)
        Response.Write("  </tr>" & vbCr)
        Response.Write("  <tr>" & vbCr)
        Response.Write("    <td valign=""top"">" & vbCr)
        Response.Write(vbTab & "<iframe frameborder=""0"" id=""frmleft"" name=""frmleft"" src=""Admin_Left.aspx"" style=""height: 100%; visibility: inherit;width: 200px;background:url(skins/images/leftop.gif) no-repeat"" allowtransparency=""true""></iframe></td>" & vbCr)
        Response.Write("    <td width=""8"" background=""Images/In_Cen_Bg.gif""><img src=""Images/In_Cen_OK.gif"" alt="""" /></td>" & vbCr)
        Response.Write("    <td style=""width: 100%"" valign=""top"">" & vbCr)
        Response.Write(vbTab & "<iframe frameborder=""0"" id=""frmright"" name=""frmright"" scrolling=""yes"" src=""Admin_Main.aspx"" style=""height: 100%; visibility: inherit; width:100%; z-index: 1""></iframe>" & vbTab & "</td>" & vbCr)
        Response.Write("  </tr>" & vbCr)
        Response.Write("</table>" & vbCr)
        Response.Write("</body>" & vbCr)
        Response.Write("</html>")
    End Sub

End Class
