''' <summary>
''' Writes "true" when the Tel query value passes ReTest's "tel" check and contains none of the
''' blocked fragments listed one per line in entry 51 of the "webset" cache, otherwise "false".
''' </summary>
Public Class _Ajax_CheckTel
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim UserTel As String = Comm.YTGlobal.ReplaceTitle(Request.QueryString("Tel"))
        Dim rsf As Boolean = Comm.YTGlobal.ReTest(UserTel, "tel")
        Dim rcode As String = Comm.YTGlobal.GetCache("webset")(51)

        If rsf = True AndAlso rcode <> "" Then
            Dim rlist() As String = Split(rcode, vbCrLf)
            Dim i As Integer
            For i = 0 To UBound(rlist)
                ' Blank lines are skipped because InStr with an empty search string returns 1,
                ' which would reject every number.
                If rlist(i) <> "" Then
                    If InStr(UserTel, rlist(i)) > 0 Then
                        rsf = False
                        Exit For
                    End If
                End If
            Next
            rlist = Nothing
        End If

        Response.Write(LCase(rsf.ToString))
    End Sub
End Class
