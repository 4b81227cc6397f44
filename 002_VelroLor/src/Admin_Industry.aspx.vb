Imports VelroLor.Comm.Admin
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Data.DbHelper
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Class Admin_Industry
    Inherits Page

    ''' <summary>
    ''' Cached industry list loaded when the page is created; the breadcrumb, the repeater and the
    ''' checks in Del, Add and Edit all read this snapshot, so rows written during the current
    ''' request do not show up in it.
    ''' </summary>
    Dim XMLDoc As XmlDocument = LoadCacheList("Industry")
    Dim Dr As SqlDataReader, Errstr As String, I_ID() As String
    Dim Path As String, Node As XmlNode
    ''' <summary>
    ''' These are passed to CheckIID for the IID from the query string before any action runs, and
    ''' Add builds each new row's parent, path and root from them.
    ''' </summary>
    Dim ThisID, IID As Integer, IPath As String = "", IPID As Integer, IName As String = "", IRootID As Integer

    Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Comm.Admin.CheckLogin(0, ",0,")
        If Not CheckPermissions("") Then
            Response.Write("您无权管理行业分类！")
            Exit Sub
        End If

        IID = Strint(Request.QueryString("IID"))
        CheckIID(IID, IPath, IPID, IName, IRootID)

        Dim Act As String = ReplaceTitle(Request.QueryString("Act")).ToLower
        ' Any non-empty Act runs its action, rebuilds the cached list from the table ordered by
        ' I_OrderID, writes Errstr and ends the response, so the listing below renders only when
        ' Act is empty; an unknown Act still rebuilds the cache and writes an empty Errstr.
        If Not Act = "" Then
            Select Case Act
                Case "add"
                    Add()
                Case "edit"
                    Edit()
                Case "del"
                    Del()
            End Select

            XMLDoc = Nothing
            DataToXml("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "Industry] Order By I_OrderID", "Industry", "IndustryList")

            I_ID = Nothing
            Response.Write(Errstr)
            Response.End()
        End If

        Dim TempStr As String = ""

        If IID > 0 Then
            Dim IPaths() As String
            IPaths = Split(IPath, ",")

            ' The path holds IDs between commas, so the split has an empty element at the end; the
            ' loop skips the first two elements and that trailing one, e.g. ",0,1,5," yields links
            ' for 1 and 5.
            For i As Integer = 2 To UBound(IPaths) - 1
                TempStr += " &gt; <a href=""?IID=" & IPaths(i) & """>"
                TempStr += XMLDoc.DocumentElement.SelectSingleNode("industry[@i_id=" & IPaths(i) & "]").Attributes("i_name").Value
                TempStr += "</a> "
            Next

            IPaths = Nothing
        End If

        Navigation.Text = TempStr

        ' Only direct children of IID are bound, so IID 0 lists the entries whose i_pid is 0.
        IndustryRepeater.DataSource = XMLDoc.DocumentElement.SelectNodes("industry[@i_pid=" & IID & "]")
        IndustryRepeater.DataBind()

        XMLDoc = Nothing
    End Sub

    Sub Del()

        I_ID = Split(ReplaceTitle(Request.QueryString("I_ID")).Replace(" ", ""), ",")

        Dim TempStr As New System.Text.StringBuilder
        Dim i As Integer, IPID As Integer

        For i = 0 To UBound(I_ID)
            ThisID = Strint(I_ID(i))

            ' Each ID must exist in the cache; the first unknown one stops the loop, and deletions
            ' already made for earlier IDs stay in place.
            Node = XMLDoc.DocumentElement.SelectSingleNode("industry[@i_id='" & ThisID & "']")
            If Node Is Nothing Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If

            IPID = Node.Attributes("i_pid").Value
            Path = Node.Attributes("i_path").Value
            Node = Nothing

            ' Each child's path starts with its parent's path, so this prefix match removes the
            ' entry and all its descendants; the trailing comma in ",1,5," keeps ",1,50," from
            ' matching.
            ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Industry] Where I_Path Like '" & Path & "%'")

            'User
            Dr = ExecuteReader(CommandType.Text, "Select U_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ComIndustryPath Like '" & Path & "%'")
            ' Matching user IDs are gathered as ",3,7", Mid drops the leading comma to give "3,7"
            ' for DelCom, and the buffer is cleared before the next ID.
            If Dr.HasRows Then
                While Dr.Read
                    TempStr.Append(",").Append(Dr("U_ID"))
                End While
                DelCom(Mid(TempStr.ToString, 2), True)
                TempStr.Remove(0, TempStr.Length)
            End If
            Dr.Close()
        Next

        TempStr = Nothing
        ' IPID here is the local variable, so the redirect goes to the parent of the last ID
        ' processed.
        Errstr = "<script>alert('删除成功!');location='Admin_Industry.aspx?IID=" & IPID & "';</script>"
    End Sub

    Sub Add()
        ' Rows 0 through CountRows inclusive are read, so CountRows is the highest row index, not
        ' the row count.
        Dim CountRows As Integer = Strint(Request.Form("CountRows"))
        Dim I_Name As String, I_OrderID As Integer, I_Comments As String
        Dim i As Integer, AddedNames As New List(Of String)

        For i = 0 To CountRows
            I_Name = ReplaceTitle(Request.Form("Name_" & i)).Replace("&nbsp;", "")
            I_OrderID = Strint(Request.Form("OrderID_" & i))
            I_Comments = ReplaceTitle(Request.Form("Comments_" & i)).Replace("&nbsp;", "")

            If Not I_Name = "" Then
                ' The cache finds siblings that already exist, and AddedNames finds repeats within
                ' this submission, because the cache is not rebuilt until after Add returns.
                If FindIndustryByName(IID, I_Name, Nothing) Is Nothing AndAlso Not AddedNames.Contains(I_Name) Then
                    AddedNames.Add(I_Name)
                    ExecuteNonQuery(ThisID, "Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "Industry] (I_Pid,I_Path,I_Name,I_OrderID,I_RootID,I_Comments) values (" & IID & ",'" & IPath & "','" & I_Name.Replace("'", "''") & "'," & I_OrderID & "," & IRootID & ",'" & I_Comments.Replace("'", "''") & "')")
                    ' The insert stores only the parent's path; this update makes it parent path
                    ' plus ThisID plus a comma, the form Del's prefix match depends on.
                    ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Industry] Set I_Path='" & IPath & ThisID & ",' Where I_ID=" & ThisID)
                    ' A top-level entry is its own root, while children inherit IRootID from their
                    ' parent.
                    If IID = 0 Then ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Industry] Set I_RootID=" & ThisID & " Where I_ID=" & ThisID)
                End If
            End If
        Next

        Errstr = "<script>location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

    ''' <summary>
    ''' Returns the first sibling under PID with exactly this name; with ExcludeID set, the node
    ''' with that i_id is skipped, so an entry being edited does not clash with its own name.
    ''' </summary>
    Private Function FindIndustryByName(ByVal PID As Integer, ByVal Name As String, ByVal ExcludeID As String) As XmlNode
        For Each N As XmlNode In XMLDoc.DocumentElement.SelectNodes("industry[@i_pid='" & PID & "']")
            Dim NameAttr As XmlAttribute = N.Attributes("i_name")
            If NameAttr Is Nothing OrElse NameAttr.Value <> Name Then Continue For
            If ExcludeID Is Nothing Then Return N
            Dim IdAttr As XmlAttribute = N.Attributes("i_id")
            ' When ExcludeID is given, nodes without an i_id attribute are never returned.
            If IdAttr IsNot Nothing AndAlso IdAttr.Value <> ExcludeID Then Return N
        Next
        Return Nothing
    End Function

    Sub Edit()
        I_ID = Split(ReplaceTitle(Request.Form("I_ID")).Replace(" ", ""), ",")

        Dim I_Name As String, I_Comments As String, I_OrderID As Integer
        Dim PCauto_ID As Integer
        For i As Integer = 0 To UBound(I_ID)
            ThisID = Strint(I_ID(i))
            I_Name = ReplaceTitle(Request.Form("I_Name_" & ThisID)).Replace("&nbsp;", "")
            I_Comments = ReplaceTitle(Request.Form("I_Comments_" & ThisID)).Replace("&nbsp;", "")
            I_OrderID = Strint(Request.Form("I_OrderID_" & ThisID))

            ' A zero ID or empty name aborts the whole loop, but rows updated for earlier IDs stay
            ' changed.
            If ThisID = 0 OrElse I_Name = "" Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If


            Node = XMLDoc.DocumentElement.SelectSingleNode("industry[@i_id='" & ThisID & "']")
            If Node Is Nothing Then
                Node = Nothing
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
                Exit Sub
            End If

            ' The parent comes from the cached node, so names are compared only against siblings
            ' under that parent.
            PCauto_ID = Node.Attributes("i_pid").Value
            Node = Nothing


            If Not FindIndustryByName(PCauto_ID, I_Name, ThisID.ToString()) Is Nothing Then
                Errstr = "<script>alert('分类名" & Chr(-24144) & HttpUtility.JavaScriptStringEncode(I_Name) & Chr(-24143) & "重复！');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
                Exit Sub
            End If


            ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Industry] Set I_Name='" & I_Name.Replace("'", "''") & "',I_OrderID=" & I_OrderID & ",I_Comments='" & I_Comments.Replace("'", "''") & "' Where I_ID=" & ThisID)
        Next

        ' Reached only when every ID passed its checks; the script alerts and then returns to the
        ' referring page.
        Errstr = "<script>alert('恭喜您！修改成功!');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
    End Sub

End Class
