Imports System.IO
Imports System.Drawing
Imports VelroLor.Comm
Imports VelroLor.Data
Public Class Upload
    Inherits System.Web.UI.Page
#Region " Web 窗体设计器生成的代码 "

    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead

    Protected WithEvents myform As System.Web.UI.HtmlControls.HtmlForm
#End Region
    ''' <summary>
    ''' Up fills sErr and sMsg, and Page_Load writes them into the response. RanNum links the stored
    ''' file to its content entry, and T is normalised to 0 or 1.
    ''' </summary>
    Private sErr, sMsg, RanNum, ReturnID As String, T As Integer
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '在此处放置初始化页的用户代码
        RanNum = YTGlobal.ReplaceTitle(Request.QueryString("r"))
        ReturnID = Request.QueryString("ID")
        T = YTGlobal.Strint(Request.QueryString("t"))
        ' Any nonzero t becomes 1, so t=5 gives 1 and t=abc gives 0 after Strint.
        If T <> 0 Then T = 1
        ' The page's own query is rebuilt so that both the upload form and the reload after an
        ' upload come back here with the same r, t and ID.
        Dim LinkQuery As String = "?r=" & Server.UrlEncode(RanNum) & "&t=" & T & "&ID=" & Server.UrlEncode(ReturnID)
        ' The random code must be 14 to 18 characters long, and its first 8 characters, read as
        ' yyyyMMdd and rewritten as yyyy-MM-dd, must pass IsDate. Anything else stops the request.
        If Not (RanNum.Length >= 14 AndAlso RanNum.Length <= 18 AndAlso IsDate(Left(RanNum, 4) & "-" & Mid(RanNum, 5, 2) & "-" & Mid(RanNum, 7, 2))) Then
            Response.Write("随机码错误！")
            Response.End()
        End If
        ' A request that is not multipart, such as a plain GET, gets a minimal page with a file
        ' input and a client-side extension check that posts back here as multipart. Response.End
        ' keeps Up from running.
        If InStr(Web.HttpContext.Current.Request.ServerVariables("CONTENT_TYPE").ToString, "multipart/form-data") = 0 Then
            Response.Write("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCr & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCr & "<head>" & vbCr & "<title>无标题页</title>" & vbCr & "<link rel=""Stylesheet"" type=""text/css"" href=""css/style.css"" />" & vbCr & "</head>" & vbCr & "<body>" & vbCr & "<script type=""text/javascript"">" & vbCr & "function CheckFile()" & vbCr & "{" & vbCr & vbTab & "var upext = 'jpg,jpeg,gif,png,swf,avi';" & vbCr & vbTab & "var ImgName = document.getElementById('upload').value;" & vbCr & vbTab & "if(ImgName==''){alert('请选择要上传的图片。');return false;}" & vbCr & vbTab & "if(ImgName.match(new RegExp('\.('+upext.replace(/,/g,'|')+')$','i')))" & vbCr & vbTab & "{" & vbCr & vbTab & vbTab & "return true;" & vbCr & vbTab & "}else{" & vbCr & vbTab & vbTab & "alert('上传文件扩展名必需为：'+upext);return false;" & vbCr & vbTab & "}" & vbCr & "}" & vbCr & "</script>" & vbCr & "<form action=""" & Server.HtmlEncode(LinkQuery) & """ method=""post"" enctype=""multipart/form-data"">" & vbCr & "<input name=""upload"" id=""upload"" type=""file"" onchange=""CheckFile();"" /><input name="""" type=""submit"" value=""上传"" />" & vbCr & "</form>" & vbCr & "</body>" & vbCr & "</html>")
            Response.End()
        End If
        Up()
        ' A referrer containing upload.aspx means the post came from the form above, usually
        ' inside a frame. In that case the parent's UpReturn is called and the form is reloaded.
        ' Any other caller gets an object with err and msg, where msg is prefixed with WebPath.
        If InStr(LCase(Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")), "upload.aspx") > 0 Then
            Response.Write("<script>parent.UpReturn('" & sErr & "','" & sMsg & "'," & T & ",'" & JsString(ReturnID) & "');location='" & JsString(LinkQuery) & "';</script>")
        Else
            Response.Write("{'err':'" & sErr & "','msg':'" & System.Configuration.ConfigurationManager.AppSettings("WebPath") & sMsg & "'}")
        End If
    End Sub
    Private Shared Function JsString(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(s.Length)
        For Each c As Char In s
            Dim code As Integer = AscW(c)
            If code < 32 OrElse code = &H2028 OrElse code = &H2029 OrElse c = "\"c OrElse c = "'"c OrElse c = """"c OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c Then
                sb.Append("\u").Append(code.ToString("x4"))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function
    Public Sub Up()
        ' Files go into a per-month folder under UpFolder. The month is not zero-padded, so March
        ' gives a folder ending in "-3". The folder is created on first use.
        Dim UpFolder As String = System.Configuration.ConfigurationManager.AppSettings("UpFolder") & Year(Today) & "-" & Month(Today)
        Dim FullFolder As String = Server.MapPath(UpFolder)
        If Not Directory.Exists(FullFolder) Then
            Directory.CreateDirectory(FullFolder)
        End If
        ' Only the first posted file is processed, and any others are ignored.
        If Request.Files.Count > 0 Then
            Dim sFileType As String = Request.Files(0).ContentType.ToLower
            ' The list is wrapped in commas so InStr only matches whole extensions. For example,
            ' ".jp" becomes ",.jp,", which is not found.
            Dim i As Integer = 0, j As Integer = 0, FileExt As String = ",.bmp,.gif,.pjpeg,.jpeg,.jpg,.png,.swf,"
            Dim fi As New FileInfo(Request.Files(0).FileName)
            ' The stored name is a new random number plus the client's extension, so no other part
            ' of the client file name reaches the path.
            Dim sNewFilename As String = YTGlobal.GetRanNum & fi.Extension
            If InStr(FileExt, "," & fi.Extension.ToLower() & ",") = 0 Then
                sErr = "只允许上传(bmp,gif,pjpeg,jpeg,jpg,png,swf)"
                Exit Sub
            End If
            ' Sizes above 2000 KB, that is more than 2,048,000 bytes, are rejected. The check
            ' happens after the extension check.
            If Request.Files(0).ContentLength / 1024 > 2000 Then
                sErr = "文件太大"
                Exit Sub
            End If
            Try
                Request.Files(0).SaveAs(FullFolder & "\" & sNewFilename)
                ' The watermark is applied only when the client reports a bmp, pjpeg or jpeg
                ' content type. GIF, PNG and SWF files are stored unchanged.
                If sFileType = "image/bmp" OrElse sFileType = "image/pjpeg" OrElse sFileType = "image/jpeg" Then
                    ' The upset entries are used by index. 0 and 1 are the minimum width and
                    ' height, and both must be above 0 to turn the watermark on. 2 is the
                    ' watermark image path under WebPath, 3 is the position mode, and 4 and 5 are
                    ' the horizontal and vertical offsets.
                    If Val(YTGlobal.GetCache("upset")(0)) > 0 AndAlso Val(YTGlobal.GetCache("upset")(1)) > 0 Then
                        Dim objImg As System.Drawing.Image = System.Drawing.Image.FromFile(Path.Combine(FullFolder, sNewFilename))
                        Dim objWat As System.Drawing.Image = System.Drawing.Image.FromFile(Server.MapPath(System.Configuration.ConfigurationManager.AppSettings("WebPath") & YTGlobal.GetCache("upset")(2)))
                        If objImg.Width >= Val(YTGlobal.GetCache("upset")(0)) AndAlso objImg.Height >= Val(YTGlobal.GetCache("upset")(1)) Then
                            ' Mode 1 places the watermark top-left, 2 bottom-left, 3 bottom-right,
                            ' and any other value top-right. For example, an 800x600 image with a
                            ' 100x50 mark, offsets 10 and 10, and mode 3 gives j=690 and i=540.
                            Select Case YTGlobal.GetCache("upset")(3)
                                Case "1"
                                    j = Val(YTGlobal.GetCache("upset")(4))
                                    i = Val(YTGlobal.GetCache("upset")(5))
                                Case "2"
                                    j = Val(YTGlobal.GetCache("upset")(4))
                                    i = objImg.Height - objWat.Height - Val(YTGlobal.GetCache("upset")(5))
                                Case "3"
                                    j = objImg.Width - objWat.Width - Val(YTGlobal.GetCache("upset")(4))
                                    i = objImg.Height - objWat.Height - Val(YTGlobal.GetCache("upset")(5))
                                Case Else
                                    j = objImg.Width - objWat.Width - Val(YTGlobal.GetCache("upset")(4))
                                    i = Val(YTGlobal.GetCache("upset")(5))
                            End Select
                            Dim g As Graphics = Graphics.FromImage(objImg)
                            g.DrawImage(objWat, New Rectangle(j, i, objWat.Width, objWat.Height), 0, 0, objWat.Width, objWat.Height, GraphicsUnit.Pixel)
                            g.Dispose()
                            ' Image.FromFile keeps the source file locked. So the marked copy is
                            ' saved with a Pic_ prefix, both images are disposed, and only then is
                            ' the original deleted and the copy renamed into its place.
                            objImg.Save(Path.Combine(FullFolder, "Pic_" & sNewFilename))
                            objWat.Dispose()
                            objImg.Dispose()
                            System.IO.File.Delete(FullFolder & "\" & sNewFilename)
                            System.IO.File.Move(FullFolder & "\Pic_" & sNewFilename, FullFolder & "\" & sNewFilename)
                        Else
                            objWat.Dispose()
                            objImg.Dispose()
                        End If
                    End If
                End If
                ' sMsg is the site-relative path sent back to the caller. It is recorded in UpFile
                ' together with the client IP and the random code.
                sMsg = UpFolder & "/" & sNewFilename
                DbHelper.ExecuteNonQuery("Insert Into [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "UpFile] (F_FileName,F_IP,F_RanNum) values ('" & sMsg & "','" & Replace(YTGlobal.getIP(), "'", "''") & "','" & RanNum & "')")
            Catch ex As Exception
                ' Any failure while saving, reading the image or inserting the row is reported
                ' through sErr with the exception message.
                sErr = "错误: " + ex.Message.ToString
            End Try
        Else
            ' A multipart post with no file lands here.
            sErr = "您没有上传任何文件"
        End If
    End Sub
End Class
