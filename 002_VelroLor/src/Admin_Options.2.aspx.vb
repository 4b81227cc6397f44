' Manages a two-level list of custom options kept in the prefixed Options table and mirrored in a
' cached XML list. Page_Load checks login and permission. When an "act" query value is present, it
' runs add, edit or delete, rebuilds the cached list from the table ordered by O_OrderID, writes
' the script held in ErrStr and ends the response. With no action, it confirms that the OID option
' exists and binds that option's children to the repeater. The actions check ids and duplicates
' before they run SQL, and report the result through ErrStr.
Imports Microsoft.VisualBasic
Imports System
Imports System.Xml
Imports VelroLor.Comm
Imports System.Configuration
Imports VelroLor.Data

Public Class Admin_Options1
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds the client script written after an action; if it is still empty at the end of Del or
    ''' Edit, no step failed and the success script is set.
    ''' </summary>
    Dim ErrStr As String
    ''' <summary>
    ''' Parent option id from the OID query value; Add stores it as O_Pid, and the success redirects
    ''' return to it.
    ''' </summary>
    Dim ThisID As Integer


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '检测用户登陆
        Admin.CheckLogin()

        '检测管理权限
        If Admin.CheckPermissions("") = False Then
            Response.Write("您无权管理自定义选项！")
            Response.End()
        End If

        Dim Action As String
        Action = YTGlobal.ReplaceTitle(Request.QueryString("act")).ToLower
        ThisID = YTGlobal.Strint(Request.QueryString("OID"))
        If Action <> "" Then
            Select Case Action
                Case "add"
                    Add()
                Case "edit"
                    Edit()
                Case "del"
                    Del()
            End Select

            ' The list is rebuilt even for an unknown action, so later XPath checks against the
            ' cache match the table.
            YTGlobal.DataToXml("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "Options] Order By O_OrderID", "Options", "OptionsList")
            Response.Write(ErrStr)
            Response.End()
        End If



        Dim xml As XmlDocument = YTGlobal.LoadCacheList("Options")
        ' If no cached node has this o_id, the page stops before any binding.
        If xml.DocumentElement.SelectSingleNode("options[@o_id='" & ThisID & "']") Is Nothing Then
            xml = Nothing : Response.Write("参数错误！") : Response.End()
        End If

        Admin_Options_Repeater.DataSource = xml.DocumentElement.SelectNodes("options[@o_pid=" & ThisID & "]")
        Admin_Options_Repeater.DataBind()

    End Sub

    Sub Del()
        Dim i As Integer
        ' O_ID may be a comma-separated list, and spaces are removed first, so "3, 5" yields "3"
        ' and "5".
        Dim ThisNodeID() As String = Split(YTGlobal.ReplaceTitle(Request.QueryString("O_ID")).Replace(" ", ""), ",")

        Dim xml As XmlDocument = YTGlobal.LoadCacheList("Options")

        ' Each id must exist in the cache before its delete; the first unknown id stops the loop,
        ' but rows deleted earlier in the loop stay deleted.
        For i = 0 To UBound(ThisNodeID)
            If xml.DocumentElement.SelectSingleNode("options[@o_id='" & YTGlobal.Strint(ThisNodeID(i)) & "']") Is Nothing Then
                ErrStr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit For
            End If
            DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Options] Where O_ID=" & YTGlobal.Strint(ThisNodeID(i)))
        Next

        ThisNodeID = Nothing
        xml = Nothing
        If ErrStr = "" Then
            ErrStr = "<script>alert('删除成功!');location='Admin_Options1.aspx?oid=" & ThisID & "';</script>"
        End If
    End Sub

    Sub Add()
        Dim Name As String = YTGlobal.ReplaceTitle(Replace(Request.Form("Name_0"), "&nbsp;", ""))
        Dim OrderID As Integer = YTGlobal.Strint(Request.Form("OrderID_0"))

        Dim xml As XmlDocument = YTGlobal.LoadCacheList("Options")
        Dim IsAdd As Integer = 0

        If Name <> "" Then
            ' The name must be non-empty and not already used by a sibling under ThisID;
            ' XPathLiteral lets names containing apostrophes still match.
            If xml.DocumentElement.SelectSingleNode("options[@o_pid='" & ThisID & "'][@o_name=" & XPathLiteral(Name) & "]") Is Nothing Then
                IsAdd = 1
            End If
        End If

        ' An order value already used by a sibling also blocks the insert; in either case no
        ' message is shown and the browser returns to the referring page.
        If IsAdd = 1 And xml.DocumentElement.SelectSingleNode("options[@o_pid='" & ThisID & "'][@o_orderid='" & OrderID & "']") Is Nothing Then
            DbHelper.ExecuteNonQuery("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "Options] (O_Name,O_OrderID,O_Pid) values ('" & Name.Replace("'", "''") & "'," & OrderID & "," & ThisID & ")")
        End If
        xml = Nothing
        ErrStr = "<script>location='" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

    ''' <summary>
    ''' Chooses a quoting that XPath accepts: single quotes, double quotes, or concat when both
    ''' appear, so a'b"c becomes concat('a',"'",'b"c').
    ''' </summary>
    Private Shared Function XPathLiteral(ByVal value As String) As String
        If Not value.Contains("'") Then Return "'" & value & "'"
        If Not value.Contains("""") Then Return """" & value & """"
        Return "concat('" & value.Replace("'", "',""'"",'") & "')"
    End Function


    Sub Edit()
        ' Each listed id has its own form fields, O_Name_<id> and O_OrderID_<id>.
        Dim ThisNodeID() As String = Split(YTGlobal.ReplaceTitle(Request.Form("O_ID")).Replace(" ", ""), ",")
        Dim ThisName As String, ThisOrderID As Integer, ThisPID As Integer
        Dim ThisNode As XmlNode
        Dim xml As XmlDocument = YTGlobal.LoadCacheList("Options")
        Dim i As Integer
        For i = 0 To UBound(ThisNodeID)
            ThisName = YTGlobal.ReplaceTitle(Replace(Request.Form("O_Name_" & ThisNodeID(i)), "&nbsp;", ""))
            ThisOrderID = YTGlobal.Strint(Request.Form("O_OrderID_" & ThisNodeID(i)))
            ' A zero id or an empty name stops the loop; earlier rows stay updated.
            If YTGlobal.Strint(ThisNodeID(i)) = 0 OrElse ThisName = "" Then
                ErrStr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit For
            End If
            ThisNode = xml.DocumentElement.SelectSingleNode("options[@o_id='" & YTGlobal.Strint(ThisNodeID(i)) & "']")
            If ThisNode Is Nothing Then
                ThisNode = Nothing
                ErrStr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit For
            End If
            ' The parent comes from the cache, so the duplicate check below compares only
            ' siblings.
            ThisPID = CInt(ThisNode.Attributes("o_pid").Value)
            ThisNode = Nothing
            ' This check queries the table, not the cache, so rows already updated in this loop
            ' are counted; a sibling with the same name or order stops the loop.
            If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select O_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Options] Where O_ID<>" & YTGlobal.Strint(ThisNodeID(i)) & " And O_PID=" & ThisPID & " And (O_Name='" & ThisName.Replace("'", "''") & "' Or O_OrderID=" & ThisOrderID & ")")) > 0 Then
                ErrStr = "<script>alert('自定义选项" & Chr(-24144) & System.Web.HttpUtility.JavaScriptStringEncode(ThisName) & Chr(-24143) & "或" & Chr(-24144) & "自定编号/排序" & Chr(-24143) & "重复！');location='" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
                Exit For
            Else
                DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Options] Set O_Name='" & ThisName.Replace("'", "''") & "',O_OrderID=" & ThisOrderID & " Where O_ID=" & YTGlobal.Strint(ThisNodeID(i)))
            End If
        Next
        ThisNodeID = Nothing
        xml = Nothing
        If ErrStr = "" Then
            ErrStr = "<script>alert('恭喜您！修改成功!');location='?oid=" & ThisID & "';</script>"
        End If
    End Sub
End Class
