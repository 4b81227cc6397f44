' Code-behind for an admin page that shows which paid options are already enabled on one info
' record and lets the admin switch more of them on and change its bidding values. On every
' request, Page_Load checks login and permission "28", loads the record by the ID query value, and
' keeps its option flags, picture list and text in fields. Button1_Click runs after Page_Load on a
' postback, so it works on the flags just re-read from the database and writes them back in one
' UPDATE.
Imports System.Web
Imports System.Web.UI.WebControls
Imports VelroLor.Comm.YTGlobal
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports VelroLor.Data.DbHelper

Partial Public Class Admin_InfoCharges
    Inherits System.Web.UI.Page

    Public DName As String
    ''' <summary>
    ''' Comma-split I_Optional; indexes 0 to 3 are flags where "0" means off, and they are written
    ''' back in the order 0,1,2,3.
    ''' </summary>
    Dim OptionalArray() As String
    Dim PicStr As String
    Dim TextStr As String
    Dim ThisID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        VelroLor.Comm.Admin.CheckLogin()
        If Not VelroLor.Comm.Admin.CheckPermissions("28") Then Response.Write("您无权编辑信息！") : Response.End()
        DName = GetCache("VirSet")(1) & GetCache("VirSet")(0)

        ThisID = Strint(Request.QueryString("ID"))
        Dim SqlStr As String = "Select I_Title,I_Optional,I_Bidding,I_BiddingStopDate,I_Text,I_Pic From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_ID=" & ThisID
        ' A positive admin city ID limits the lookup to records whose I_CityPath starts with the
        ' session's city path, with single quotes doubled.
        If Strint(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")) > 0 Then SqlStr = SqlStr & " And I_CityPath Like '" & Replace(CStr(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath")), "'", "''") & "%'"
        Dim rs As DataTable = ExecuteDataset(SqlStr).Tables(0)
        ' Response.End stops the request here, so the row reads below never run on an empty
        ' result.
        If rs.Rows.Count = 0 Then
            rs.Dispose()
            rs = Nothing
            Response.Write("参数错误！")
            Response.End()
        End If
        OptionalArray = Split(rs.Rows(0)("I_Optional"), ",")
        PicStr = rs.Rows(0)("I_Pic")
        TextStr = rs.Rows(0)("I_Text")

        ' Labels and row visibility are only set on the first render; on a postback the fields are
        ' refreshed but the controls keep their posted state.
        If IsPostBack = False Then
            TitleContainer.Text = rs.Rows(0)("I_Title")
            Bidding.Text = rs.Rows(0)("I_Bidding")
            BiddingStopDate.Text = Format(rs.Rows(0)("I_BiddingStopDate"), "yyyy-MM-dd")

            ' Each option row is hidden unless its site setting and its VirSet entry both allow
            ' it; an option whose flag is not "0" gets a label marking it as used.
            If GetCache("webset")(35) = "1" Then
                If GetCache("VirSet")(5) = "0" Then
                    ColorContainer.Parent.Visible = False
                Else
                    If OptionalArray(1) <> "0" Then ColorContainer.Text = "已使用"
                End If
            Else
                ColorContainer.Parent.Visible = False
            End If

            If GetCache("webset")(41) = "1" And GetCache("VirSet")(6) <> "0" Then
                If OptionalArray(2) <> "0" Then PreviewPicContainer.Text = "已使用"
            Else
                PreviewPicContainer.Parent.Visible = False
            End If

            If GetCache("webset")(33) <> "0" And GetCache("VirSet")(7) <> "0" Then
                If OptionalArray(3) <> "0" Then PicContainer.Text = "已使用"
            Else
                PicContainer.Parent.Visible = False
            End If

            If GetCache("webset")(29) = "1" And GetCache("VirSet")(9) <> "0" Then
                If OptionalArray(0) <> "0" Then EditorContainer.Text = "已使用"
            Else
                EditorContainer.Parent.Visible = False
            End If

            If GetCache("webset")(38) <> "1" Then
                BiddingContainer.Parent.Visible = False
            End If

            ' Cleared only after the first render; a postback's click handler uses the array
            ' rebuilt by that request's own Page_Load.
            OptionalArray = Nothing
        End If

        rs.Dispose()
        rs = Nothing
    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Dim UpStr As String = ""

        ' Each flag only moves from "0" to "1" when its option is enabled and its checkbox is
        ' ticked; no branch sets a flag back to "0".
        If GetCache("webset")(35) = "1" Then
            If GetCache("VirSet")(5) <> "0" Then
                If OptionalArray(1) = "0" Then
                    If Color.Checked = True Then
                        OptionalArray(1) = "1"
                    End If
                End If
            End If
        End If

        If GetCache("webset")(41) = "1" Then
            If GetCache("VirSet")(6) <> "0" Then
                If OptionalArray(2) = "0" Then
                    If PreviewPic.Checked = True Then
                        OptionalArray(2) = "1"
                    End If
                End If
            End If
        End If

        If GetCache("webset")(33) <> "0" Then
            If GetCache("VirSet")(7) <> "0" Then
                If OptionalArray(3) = "0" Then
                    If Pic.Checked = True Then
                        OptionalArray(3) = "1"
                    End If
                End If
            End If
        End If

        If GetCache("webset")(29) = "1" Then
            If GetCache("VirSet")(9) <> "0" Then
                If OptionalArray(0) = "0" Then
                    If Editor.Checked = True Then
                        OptionalArray(0) = "1"

                        ' Each picture path becomes an img tag appended to the text; for PicStr
                        ' "a.jpg,b.jpg" the text gains "<br /><img src=WebPath+a.jpg />" then "<br
                        ' /><img src=WebPath+b.jpg />".
                        If PicStr <> "" Then
                            UpStr = ",I_Text='" & Replace(TextStr, "'", "''") & "<br /><img src=""" & ConfigurationManager.AppSettings("WebPath") & Replace(Replace(PicStr, "'", "''"), ",", """ /><br /><img src=""" & ConfigurationManager.AppSettings("WebPath")) & """ />'"
                        End If
                    End If
                End If
            End If
        End If

        If GetCache("webset")(38) = "1" Then
            ' Bidding values are saved only when the stop date is today or later, since DateDiff
            ' in days is then 0 or more; text that CDate cannot parse throws.
            If DateDiff("D", Today, CDate(BiddingStopDate.Text)) >= 0 Then
                UpStr &= ",I_Bidding=" & Strint(Bidding.Text) & ",I_BiddingStopDate='" & CDate(BiddingStopDate.Text) & "'"
            End If
        End If

        ' UpStr is either empty or starts with a comma, so it joins the SET list straight after
        ' I_Optional.
        ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Set I_Optional='" & OptionalArray(0) & "," & OptionalArray(1) & "," & OptionalArray(2) & "," & OptionalArray(3) & "'" & UpStr & " Where I_ID=" & ThisID)
        OptionalArray = Nothing
        Response.Write("<script>alert('提交成功！');location='Admin_InfoList.aspx'</script>")
        Response.End()
    End Sub
End Class
