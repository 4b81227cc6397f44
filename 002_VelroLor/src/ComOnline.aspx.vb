Imports VelroLor.Comm
Imports System.data.SqlClient
Imports VelroLor.Data
Imports System.Data
Imports System.Configuration
Partial Class _UserCenter_ComOnline
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Errstr holds the script that Page_Load writes after Add, Edit or Del has run.
    ''' </summary>
    Dim Errstr As String
    Dim O_ID() As String
    Dim searchRows() As DataRow
    Dim ThisID As Integer
    Dim ComID As Integer
    Protected Sub Page_Load(ByVal Sender As Object, ByVal E As EventArgs) Handles Me.Load
        checkLogin("<script>location='" & ConfigurationManager.AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/") & "'</script>")
        ComID = Strint(Session(ConfigurationManager.AppSettings("CacheName") & "_UserID"))
        ' A U_ComMark of 0 for this user writes the shop-not-opened alert with a redirect and ends
        ' the response.
        If DbHelper.ExecuteScalar(CommandType.text, "Select U_ComMark From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ID=" & ComID) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If
        ' Any non-empty Act ends the response after Errstr is written. An unrecognised Act writes
        ' an empty Errstr and does not render the list.
        Dim theAct As String = ReplaceTitle(Request.QueryString("Act")).ToLower
        If theAct <> "" Then
            Select Case theAct
                Case "add"
                    Add()
                Case "edit"
                    Edit()
                Case "del"
                    Del()
            End Select
            O_ID = Nothing
            Response.Write(Errstr)
            Response.End()
        End If

        Dim dt As DataTable
        ' Only this shop's contact entries (O_ComID) are listed.
        dt = DbHelper.ExecuteDataset("Select O_ID,O_Name,O_Uin,O_Type From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComOnline] " _
             & "Where O_ComID=" & ComID).Tables(0)

        OnlineRepeater.DataSource = dt
        OnlineRepeater.DataBind()
        dt.Dispose()
        dt = Nothing
    End Sub

    ''' <summary>
    ''' O_ID comes from the query string as a comma-separated list. One entry that gives 0 from
    ''' Strint sets the error script and deletes nothing.
    ''' </summary>
    Sub Del()
        Dim idList As String = ReplaceTitle(Request.QueryString("O_ID")).Replace(" ", "")
        O_ID = Split(idList, ",")
        For i As Integer = 0 To UBound(O_ID)
            If Strint(O_ID(i)) = 0 Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
        Next
        ' O_ComID=ComID limits the delete to the user's own entries.
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComOnline] Where O_ID in(" & idList & ") And O_ComID=" & ComID)
        Errstr = "<script>alert('删除成功!');location='ComOnline.aspx';</script>"
    End Sub

    Sub Add()
        ' Name and number are both required. When either is empty nothing is inserted, but the
        ' redirect back to the referrer is still written.
        Dim oname = ReplaceTitle(Request.Form("O_Name")).Replace("&nbsp;", "")
        Dim ouin = ReplaceTitle(Request.Form("O_Uin"))
        Dim otype As Int16 = Strint(Request.Form("O_Type"))
        If oname <> "" And ouin <> "" Then
            DbHelper.ExecuteNonQuery("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "ComOnline] (O_Name,O_Uin,O_ComID,O_Type) values ('" & oname.Replace("'", "''") & "','" & ouin.Replace("'", "''") & "'," & ComID & "," & otype & ")")
        End If
        ' JavaScriptStringEncode escapes the referrer so it can sit inside the quoted location
        ' string.
        Errstr = "<script>location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

    ''' <summary>
    ''' For each ID in the posted O_ID list, reads the fields suffixed with that ID. For example,
    ''' O_ID="4,9" reads O_Name_4/O_Uin_4/O_Type_4 and then the _9 fields.
    ''' </summary>
    Sub Edit()
        Dim idList As String = ReplaceTitle(Request.Form("O_ID")).Replace(" ", "")
        Dim oname As String
        Dim ouin As String
        Dim otype As Integer

        O_ID = Split(idList, ",")
        Dim dt As DataTable
        ' The shop's own rows are loaded once, so each posted ID can be checked for ownership
        ' before its update.
        dt = DbHelper.ExecuteDataset("Select O_ID,O_Name,O_Uin,O_Type From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComOnline] " _
             & "Where O_ComID=" & ComID).Tables(0)
        For i As Integer = 0 To UBound(O_ID)
            ThisID = Strint(O_ID(i))
            oname = ReplaceTitle(Request.Form("O_Name_" & ThisID)).Replace("&nbsp;", "")
            ouin = ReplaceTitle(Request.Form("O_Uin_" & ThisID))
            otype = Strint(Request.Form("O_Type_" & ThisID))
            ' The GoTo jumps into the Else branch, so an ID of 0, an empty name or an empty number
            ' all end at the same error script.
            If ThisID <> 0 Then
                If oname = "" Then
                    GoTo Err
                ElseIf ouin = "" Then
                    GoTo Err
                End If
            Else
Err:
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            ' An ID not among this shop's rows stops the loop. Updates already made for earlier
            ' IDs in the list stay in place.
            If dt.Select("O_id=" & ThisID).Length = 0 Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If
            ' The Update filters only on O_ID and relies on the ownership check above.
            DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ComOnline] Set O_Name='" & oname.Replace("'", "''") & "',O_Uin='" & ouin.Replace("'", "''") & "',O_Type=" & otype & " Where O_ID=" & ThisID)
        Next

        Errstr = "<script>alert('恭喜您！修改成功!');location='" & System.Web.HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub
End Class
