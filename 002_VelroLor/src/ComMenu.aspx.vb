Imports System.Object
Imports System.Configuration.ConfigurationManager
Imports System.Web.UI.WebControls
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data
''' <summary>
''' Serves the shop owner's menu editor: it lists, adds, edits and deletes ComCategory rows of type
''' 2 that belong to the logged-in user. A request with an Act value runs one action and ends the
''' response. A request without one binds the direct children of TID to MenuRepeater.
''' </summary>
Public Class _UserCenter_ComMenu
    Inherits System.Web.UI.Page
    Protected WithEvents Navigation As System.Web.UI.WebControls.Label
    Protected WithEvents MenuRepeater As System.Web.UI.WebControls.Repeater
    ''' <summary>
    ''' Holds the script that an action builds. Page_Load writes it out and ends the response
    ''' whenever Act is non-empty, so an unknown Act produces an empty response.
    ''' </summary>
    Dim Errstr As String
    ''' <summary>
    ''' Holds the comma-separated ids that Del reads from the query string and Edit reads from the
    ''' form, split into pieces.
    ''' </summary>
    Dim T_ID() As String
    Dim searchRows() As DataRow
    ''' <summary>
    ''' Holds the id being handled in the loops of Del and Edit. Add passes it to ExecuteNonQuery
    ''' with the insert and then uses it as the T_ID in its path update.
    ''' </summary>
    Dim ThisID As Integer
    ''' <summary>
    ''' Holds the session user id. Every query and delete on ComCategory filters on it, so one
    ''' shop's rows are kept apart from another's.
    ''' </summary>
    Dim ComID As Integer

    ''' <summary>
    ''' Holds every type-2 category of this shop, ordered by T_OrderID. It is loaded before dispatch
    ''' so Del can check submitted ids against it, and it is disposed on either path through
    ''' Page_Load.
    ''' </summary>
    Private Dt As DataTable
    ''' <summary>
    ''' Holds the parent id from the query string. When it is missing or not numeric, it is whatever
    ''' Strint returns, and it is used both as the listed parent and as T_Pid for a new row.
    ''' </summary>
    Public TID As Integer
    ''' <summary>
    ''' TPath, TPID, TName and TRootID are passed to CheckPID together with ComID and TID. Add later
    ''' builds the new row from TPath and TPID as they stand after that call.
    ''' </summary>
    Dim TPath As String = ""
    Dim TPID As Integer
    Dim TName As String = ""
    Dim TRootID As Integer


    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CheckLogin("<script>location='" & AppSettings("WebPath") & "login.aspx?Page=" & PageLink("UserCenter/") & "'</script>")
        ComID = Strint(Session(AppSettings("CacheName") & "_UserID"))
        ' A U_ComMark of 0 means the shop is not opened yet. The page alerts, sends the user to
        ' ComEdit.aspx, and Response.End stops all further processing.
        If DbHelper.ExecuteScalar(CommandType.Text, "Select U_ComMark From [" & AppSettings("TablePrefix") & "User] Where U_ID=" & ComID) = 0 Then
            Response.Write("<script>alert('您暂未申请开通商铺，请先开通商铺！');location='" & PageLink("ComEdit.aspx") & "';</script>")
            Response.End()
        End If
        TID = Strint(Request.QueryString("TID"))
        ' The trailing 2 matches the T_Type used by every query on this page.
        CheckPID(ComID, TID, TPath, TPID, TName, TRootID, 2)
        ' The value is lowercased, so "ADD", "Add" and "add" all reach the same action.
        Dim act As String = ReplaceTitle(Request.QueryString("Act")).ToLower

        Dt = DbHelper.ExecuteDataset("Select T_ID,T_Name,T_PID,T_OrderID,T_Path,T_Target,T_Selcoltype,T_Url From [" & AppSettings("TablePrefix") & "ComCategory] Where T_ComID=" & ComID & " And T_Type=2 Order By T_OrderID").Tables(0)
        Select Case act
            Case "add"
                Call Add()
            Case "edit"
                Call Edit()
            Case "del"
                Call Del()
            Case Else

        End Select


        ' Action requests never reach the listing below. Dt is released here because the listing
        ' code that would otherwise dispose it is skipped.
        If act <> "" Then
            T_ID = Nothing
            Dt.Dispose()
            Dt = Nothing
            Response.Write(Errstr)
            Response.End()
        End If


        ' This keeps only the direct children of TID. For example, with TID=0 it selects the rows
        ' whose T_PID is 0.
        searchRows = Dt.Select("T_PID=" & TID)
        Dim DTN As New DataTable
        ' Clone copies the columns but no rows, which gives ImportRow a table with a matching
        ' schema to receive the selected rows.
        DTN = Dt.Clone
        Dt.Dispose()
        Dt = Nothing

        Dim DRow As DataRow
        For Each DRow In searchRows
            DTN.ImportRow(DRow)
        Next

        MenuRepeater.DataSource = DTN
        MenuRepeater.DataBind()

        DTN.Dispose()
        DTN = Nothing
    End Sub
    ''' <summary>
    ''' Deletes each listed id that appears in Dt. The first id not found sets an error and stops
    ''' the loop, but deletions already made for earlier ids stay done. For example, with T_ID "3,7"
    ''' where 7 is unknown, id 3 and its matches are removed before the error appears.
    ''' </summary>
    Public Sub Del()
        T_ID = Split(ReplaceTitle(Request.QueryString("T_ID")).Replace(" ", ""), ",")
        Dim I As Integer
        For I = 0 To UBound(T_ID)
            ThisID = Strint(T_ID(I))
            If Dt.Select("t_id=" & ThisID).Length = 0 Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If

            ' Matches every row of this shop whose T_Path contains ",id,", whatever its T_Type.
            ' The delete therefore takes the row's descendants along with it, as long as their
            ' paths carry that id.
            DbHelper.ExecuteNonQuery("Delete From [" & AppSettings("TablePrefix") & "ComCategory] Where T_ComID=" & ComID & " And T_Path Like '%," & ThisID & ",%'")
        Next

        Errstr = "<script>alert('删除成功!');location='ComMenu.aspx';</script>"

    End Sub

    ''' <summary>
    ''' Inserts one menu row under TID from the posted fields. It then redirects to the referring
    ''' page, even when nothing was inserted.
    ''' </summary>
    Public Sub Add()
        Dim MenuName As String = ReplaceTitle(Request.Form("T_Name")).Replace("&nbsp;", "")
        Dim TOrderID As Integer
        ' Any target other than "_self", compared without regard to case, is stored as "_blank".
        Dim Target As String = IIf(ReplaceTitle(Request.Form("T_Target")).Replace("&nbsp;", "").ToLower = "_self", "_self", "_blank")
        Dim Selcoltype As String = ReplaceTitle(Request.Form("T_Selcoltype")).Replace("&nbsp;", "")
        Dim Url As String
        TOrderID = Strint(Request.Form("T_OrderID"))

        ' The known column types are stored as fixed template URL strings. Any other value is
        ' stored as Selcoltype "0" together with the free URL the user posted.
        Select Case Selcoltype.ToLower
            Case "index"
                Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},)$}"
            Case "product"
                Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},productlist.aspx)$}"
            Case "news"
                Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},newslist.aspx)$}"
            Case "coupons"
                Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},couponslist.aspx)$}"
            Case "comments"
                Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},comments.aspx)$}"
            Case "message"
                Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},message.aspx)$}"
            Case "photos"
                Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},photoslist.aspx)$}"
            Case "about"
                Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},about.aspx)$}"
            Case "contact"
                Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},contact.aspx)$}"
            Case Else
                Selcoltype = "0"
                Url = ReplaceTitle(Request.Form("T_Url")).Replace("&nbsp;", "")
        End Select


        If MenuName <> "" Then
            DbHelper.ExecuteNonQuery(ThisID, "Insert Into [" & AppSettings("TablePrefix") & "ComCategory] (T_Pid,T_Path,T_Name,T_OrderID,T_ComID,T_Type,T_Target,T_SelcolType,T_Url) values (" & TID & ",'" & SqlString(TPath) & "','" & SqlString(MenuName) & "'," & TOrderID & "," & ComID & ",2,'" & SqlString(Target) & "','" & SqlString(Selcoltype) & "','" & SqlString(Url) & "')")
            ' Only when TPID is 0 does the stored path get the new id appended. For example, with
            ' TPath "," and new id 9, T_Path becomes ",9,".
            If TPID = 0 Then
                DbHelper.ExecuteNonQuery("UpDate [" & AppSettings("TablePrefix") & "ComCategory] Set T_Path='" & TPath & ThisID & ",' Where T_ID=" & ThisID)
            End If
        End If

        ' JavaScriptStringEncode escapes the referer so it cannot end the script's string literal
        ' early.
        Errstr = "<script>location='" & HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"

    End Sub


    ''' <summary>
    ''' Updates each id listed in T_ID from form fields named with that id as a suffix, such as
    ''' T_Name_5. Rows with an empty name are skipped. Unlike Add, Selcoltype is compared without
    ''' lowercasing here, so "Index" falls through to the custom-URL case.
    ''' </summary>
    Public Sub Edit()
        T_ID = Split(ReplaceTitle(Request.Form("T_ID")).Replace(" ", ""), ",")
        Dim I As Integer
        For I = 0 To UBound(T_ID)
            ThisID = Strint(T_ID(I))
            Dim MenuName As String = ReplaceTitle(Request.Form("T_Name_" & ThisID)).Replace("&nbsp;", "")
            Dim Target As String = IIf(ReplaceTitle(Request.Form("T_Target_" & ThisID)).Replace("&nbsp;", "").ToLower = "_self", "_self", "_blank")
            Dim Selcoltype As String = ReplaceTitle(Request.Form("T_Selcoltype_" & ThisID)).Replace("&nbsp;", "")
            Dim TOrderID As Integer
            Dim Url As String
            TOrderID = Strint(Request.Form("T_OrderID_" & ThisID))
            Select Case Selcoltype
                Case "index"
                    Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},)$}"
                Case "product"
                    Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},productlist.aspx)$}"
                Case "news"
                    Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},newslist.aspx)$}"
                Case "coupons"
                    Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},couponslist.aspx)$}"
                Case "comments"
                    Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},comments.aspx)$}"
                Case "message"
                    Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},message.aspx)$}"
                Case "photos"
                    Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},photoslist.aspx)$}"
                Case "about"
                    Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},about.aspx)$}"
                Case "contact"
                    Url = "{$formatcomurl({#getcominfo(comdomain)#},{#getcominfo(comdomainstopdate)#},{#getcominfo(comdomainmark)#},{#comid#},contact.aspx)$}"
                Case Else
                    Selcoltype = "0"
                    Url = ReplaceTitle(Request.Form("T_Url_" & ThisID)).Replace("&nbsp;", "")
            End Select

            If MenuName <> "" Then
                ' The ComID condition means an id belonging to another shop matches no row, so
                ' nothing is changed for it.
                DbHelper.ExecuteNonQuery("UpDate [" & AppSettings("TablePrefix") & "ComCategory] Set T_Name='" & SqlString(MenuName) & "',T_OrderID=" & TOrderID & ",T_Target='" & SqlString(Target) & "',T_Selcoltype='" & SqlString(Selcoltype) & "',T_Url='" & SqlString(Url) & "' Where T_ComID=" & ComID & " And T_ID=" & ThisID)
            End If
        Next

        Errstr = "<script>alert('恭喜您！修改成功!');location='" & HttpUtility.JavaScriptStringEncode(Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal, and turns Nothing
    ''' into an empty string.
    ''' </summary>
    Private Shared Function SqlString(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Return Value.Replace("'", "''")
    End Function
End Class
