Imports System.Configuration
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class Admin_UserFaceList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Bound to a reader over every UserFace row, ordered by F_OrderID then F_ID, and that reader
    ''' is closed right after DataBind.
    ''' </summary>
    Protected WithEvents Admin_UserFaceList_Repeater As System.Web.UI.WebControls.Repeater


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim act As String

        ' When the permission check returns False, the message is written and Page_Load returns
        ' without running an action or binding the list.
        Call Admin.CheckLogin(0, ",0,")
        If Admin.CheckPermissions("") = False Then
            Response.Write("您无权管理头像！")
            Exit Sub
        End If
        act = YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower()
        ' The chosen action runs before the list query, so the rows shown already reflect the
        ' delete or update; an unknown or empty act only lists.
        Select Case act
            Case "del"
                Call Del()
            Case "save"
                Call Save()
            Case "edit"
                Call Edit()
        End Select
        '列表
        Dim listRs As SqlClient.SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, "Select F_ID,F_Name,F_Pic,F_RanNum,F_OrderID From [" & ConfigurationManager.AppSettings("TablePrefix") & "UserFace] Order By F_OrderID,F_ID")
        Try
            Admin_UserFaceList_Repeater.DataSource = listRs
            Admin_UserFaceList_Repeater.DataBind()
        Finally
            listRs.Close()
        End Try
    End Sub

    Sub Del()
        Dim ID As String, arr() As String, I As Integer, rs As SqlClient.SqlDataReader


        ' Spaces are stripped and each comma entry is replaced by its YTGlobal.Strint value, so
        ' "3, 5" becomes "3,5". One entry giving 0 ends the response before any delete, so either
        ' all listed faces are deleted or none are.
        ID = YTGlobal.ReplaceTitle(Replace(Request.QueryString("ID"), " ", ""))
        If ID = "" Then
            Response.End()
        End If
        arr = Split(ID, ",")
        For I = 0 To UBound(arr)
            If YTGlobal.Strint(arr(I)) = 0 Then
                arr = Nothing
                Response.End()
            End If
            arr(I) = CStr(YTGlobal.Strint(arr(I)))
        Next
        ID = Join(arr, ",")
        arr = Nothing

        ' Picture files are removed through each row's F_RanNum before the rows are deleted,
        ' because the delete drops the F_RanNum values this step needs.
        rs = DbHelper.ExecuteReader(CommandType.Text, "Select F_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "UserFace] Where F_ID in (" & ID & ")")
        Do While rs.Read()
            Call YTGlobal.RanNumDelFile(rs("F_RanNum"))
        Loop
        rs.Close()

        Call DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "UserFace] Where F_ID in (" & ID & ")")
    End Sub

    Sub Save()
        Dim ID As Integer, rs As DataTable
        Dim F_Name As String, F_Pic As String, F_RanNum As String
        Dim OrderId As Integer

        ' An ID of 0 inserts a new face, and any other value updates that F_ID. An empty name,
        ' picture or F_RanNum ends the response.
        ID = YTGlobal.Strint(Request.QueryString("ID"))
        OrderId = YTGlobal.Strint(Request.Form("F_OrderID"))
        F_Name = YTGlobal.ReplaceTitle(Request.Form("F_Name"))
        F_Pic = YTGlobal.ReplaceTitle(Request.Form("F_Pic"))
        F_RanNum = YTGlobal.ReplaceTitle(Request.Form("F_RanNum"))

        If F_Name = "" OrElse F_Pic = "" OrElse F_RanNum = "" Then
            Response.End()
        End If

        If ID = 0 Then
            '删除临时图片并返回真实图片地址
            F_Pic = YTGlobal.ExtractionPic(F_RanNum, F_Pic)
            ' For a new face the posted F_RanNum goes to ExtractionPic, and an empty result ends
            ' the response before UpdateUp or the insert run.
            If F_Pic = "" Then
                Response.End()
            End If

            '更新编号
            Call YTGlobal.UpdateUp(F_Pic, F_RanNum)

            Call DbHelper.ExecuteNonQuery("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "UserFace] (F_Name,F_Pic,F_RanNum,F_OrderID) values ('" & Replace(F_Name, "'", "''") & "','" & Replace(F_Pic, "'", "''") & "','" & Replace(F_RanNum, "'", "''") & "'," & OrderId & ")")
        Else
            rs = DbHelper.ExecuteDataset(CommandType.Text, "Select F_Pic,F_RanNum From [" & ConfigurationManager.AppSettings("TablePrefix") & "UserFace] Where F_ID=" & ID).Tables(0)
            If rs.Rows.Count = 0 Then
                rs.Dispose()
                rs = Nothing
                Response.End()
            End If

            ' ExtractionPic runs only when the posted picture differs from the stored one, and
            ' then it uses the stored F_RanNum; the update never changes F_RanNum.
            If rs.Rows(0)("F_Pic") <> F_Pic Then
                '删除临时图片并返回真实图片地址
                F_Pic = YTGlobal.ExtractionPic(rs.Rows(0)("F_RanNum"), F_Pic)
                If F_Pic = "" Then
                    rs.Dispose()
                    rs = Nothing
                    Response.End()
                End If
            End If

            rs.Dispose()
            rs = Nothing
            Call DbHelper.ExecuteNonQuery("Update [" & ConfigurationManager.AppSettings("TablePrefix") & "UserFace] Set F_Pic='" & Replace(F_Pic, "'", "''") & "',F_Name='" & Replace(F_Name, "'", "''") & "',F_OrderID=" & OrderId & " Where F_ID=" & ID)
        End If
    End Sub

    Sub Edit()
        Dim F_Name As String, desArr() As String, I As Integer

        ' Each positive entry n in the comma list reads its own fields F_Name_n and F_OrderID_n,
        ' so "4,9" updates rows 4 and 9. Entries that are not positive are skipped, unlike in Del.
        F_Name = YTGlobal.ReplaceTitle(Replace(Request.Form("ID"), " ", ""))
        If F_Name = "" Then
            Response.End()
        End If
        desArr = Split(F_Name, ",")
        For I = 0 To UBound(desArr)
            If YTGlobal.Strint(desArr(I)) > 0 Then
                Call DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UserFace] Set F_OrderID=" & YTGlobal.Strint(Request.Form("F_OrderID_" & desArr(I))) & ",F_Name='" & Replace(YTGlobal.ReplaceTitle(Request.Form("F_Name_" & desArr(I))), "'", "''") & "' Where F_ID=" & YTGlobal.Strint(desArr(I)))
            End If
        Next
        desArr = Nothing
        ' The referrer is escaped with JavaScriptStringEncode because it sits inside a quoted
        ' script string; Page_Load still binds the list after this.
        Response.Write("<script>alert('恭喜您！修改成功!');location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>")
    End Sub


End Class
