Imports System.Configuration
Imports VelroLor.Comm.YTGlobal
Imports VelroLor.Comm.Admin
Imports VelroLor.Data
Partial Class Admin_Admin
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Admin record ID from the query string, set on every request by Page_Load and read again by
    ''' Submit_Click on the postback; a value above 0 means edit mode and 0 or less means add mode.
    ''' </summary>
    Private ThisID As Integer
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Comm.Admin.CheckLogin(0, ",0,")
        ThisID = Strint(Request.QueryString("ID"))
        ' Editing needs permission "7" and adding needs "6", and an admin may not edit their own
        ' ID; each refusal writes a message and Response.End stops all further processing.
        If ThisID > 0 Then
            If CheckPermissions("7") = False Then
                Response.Write("您无权编辑管理员！") : Response.End()
            End If
            ' Session keys here and below are the CacheName app setting followed by a suffix such
            ' as "Admin_ID".
            If Strint(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID")) = ThisID Then
                Response.Write("您无权编辑自身帐号！") : Response.End()
            End If
        Else
            If CheckPermissions("6") = False Then
                Response.Write("您无权添加管理员！") : Response.End()
            End If
        End If
        If IsPostBack = False Then
            Dim RSObj As DataTable
            If ThisID > 0 Then
                ' The A_Path filter matches only rows whose comma-delimited path contains the
                ' current admin's ID, so a session ID of 5 matches ",1,5," but not ",1,15,". When
                ' no row matches, the page ends with no output.
                RSObj = DbHelper.ExecuteDataset(CommandType.Text, "Select A_Permissions,A_UserName,A_UserPass,A_CityID,A_CityPath From [" & ConfigurationManager.AppSettings("TablePrefix") & "Admin] Where A_Path Like '%," & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID") & ",%' And A_ID=" & ThisID).Tables(0)
                If RSObj.Rows.Count = 0 Then
                    RSObj.Clear()
                    Response.End()
                End If
                UserName.Text = RSObj.Rows(0)("A_UserName")
                ' The stored password value is written into the value attribute of both UserPass
                ' and OUserPass, so an untouched field posts the stored value back, which
                ' Submit_Click relies on.
                UserPass.Attributes.Add("value", RSObj.Rows(0)("A_UserPass"))
                OUserPass.Attributes.Add("value", RSObj.Rows(0)("A_UserPass"))
                CityID.Value = RSObj.Rows(0)("A_CityID")
                AdminCityPath.Value = RSObj.Rows(0)("A_CityPath")
                SelectPermissions.Value = RSObj.Rows(0)("A_Permissions")
                RSObj.Clear()
            Else
                ' A new admin starts with the current admin's own city ID and city path.
                CityID.Value = HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityID")
                AdminCityPath.Value = HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath")
            End If
            AllPermissions.Value = HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_Permissions")
        End If
    End Sub

    Protected Sub Submit_Click(sender As Object, e As EventArgs)
        ' Permissions come from the posted form field with spaces stripped; an empty permission
        ' list, user name or password ends the handler without any message.
        Dim Permissions As String = ReplaceTitle(Request.Form("Permissions")).Replace(" ", "")
        Dim AdminUserName As String = ReplaceTitle(UserName.Text)
        Dim AdminUserPass As String = ReplaceTitle(UserPass.Text)
        If Permissions = "" Then Exit Sub
        If AdminUserName = "" Then Exit Sub
        If AdminUserPass = "" Then Exit Sub
        Dim ThisPath As String = "", ThisPID As String = "", ThisCityID As Integer = Strint(CityID.Value)
        CheckCID(ThisCityID, ThisPath, Nothing, ThisPID, Nothing)
        ' The chosen city's path must contain the current admin's city path; otherwise InStr
        ' returns 0 and the save is dropped silently.
        If InStr(ThisPath, HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_CityPath")) = 0 Then Exit Sub
        ' Unless CheckPermissions("") passes, each requested permission must appear comma-wrapped
        ' in the session list, so requesting "3,9" against ",3,7," fails on 9 and nothing is
        ' saved.
        If CheckPermissions("") = False Then
            Dim MyPermissions As String() = Split(Permissions, ",") : For i = 0 To UBound(MyPermissions) : If InStr(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_Permissions"), "," & MyPermissions(i) & ",") = 0 Then MyPermissions = Nothing : Exit Sub
            Next
        End If
        ' Wrapping in commas gives the stored form ",3,7," that these comma-delimited InStr
        ' lookups expect.
        Permissions = "," & Permissions & ","
        If ThisID > 0 Then
            ' If the posted password equals the stored value, it was left unchanged and is kept as
            ' is; otherwise it is treated as a new password and hashed with MD5(…, 16), which
            ' avoids hashing an existing hash a second time.
            If HasRow("Select A_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Admin] Where A_UserPass=@UserPass And A_ID=" & ThisID, New SqlClient.SqlParameter("@UserPass", AdminUserPass)) = False Then AdminUserPass = Comm.YTGlobal.MD5(AdminUserPass, 16)
            ' The update uses the same A_Path restriction as the load query, and the success alert
            ' is written whatever row count results.
            RunCommand("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Admin] Set A_Permissions=@Permissions,A_UserName=@UserName,A_UserPass=@UserPass,A_CityID=" & ThisCityID & ",A_CityPath=@CityPath Where A_Path Like '%," & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID") & ",%' And A_ID=" & ThisID, New SqlClient.SqlParameter("@Permissions", Permissions), New SqlClient.SqlParameter("@UserName", AdminUserName), New SqlClient.SqlParameter("@UserPass", AdminUserPass), New SqlClient.SqlParameter("@CityPath", ThisPath))
            Response.Write("<script>alert('编辑成功！');location='Admin_AdminList.aspx';</script>")
        Else
            ' Duplicate user names are rejected only when adding; the edit branch has no such
            ' check.
            If HasRow("Select A_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "Admin] Where A_UserName=@UserName", New SqlClient.SqlParameter("@UserName", AdminUserName)) Then
                Response.Write("<script>alert('帐号重复！');history.go(-1);</script>") : Exit Sub
            End If
            ' The new admin's path is the parent's A_Path plus the parent ID and a comma, so a
            ' parent path ",1," with session ID 5 gives ",1,5,", which the later Like '%,5,%'
            ' filters match.
            Dim ParentPath As String = DbHelper.ExecuteScalar(CommandType.Text, "Select A_Path From [" & ConfigurationManager.AppSettings("TablePrefix") & "Admin] Where A_ID=" & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID")) & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID") & ","
            RunCommand("Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "Admin] (A_Permissions,A_UserName,A_UserPass,A_CityID,A_CityPath,A_PID,A_Path) values (@Permissions,@UserName,@UserPass," & ThisCityID & ",@CityPath," & HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_ID") & ",@Path)", New SqlClient.SqlParameter("@Permissions", Permissions), New SqlClient.SqlParameter("@UserName", AdminUserName), New SqlClient.SqlParameter("@UserPass", Comm.YTGlobal.MD5(AdminUserPass, 16)), New SqlClient.SqlParameter("@CityPath", ThisPath), New SqlClient.SqlParameter("@Path", ParentPath))
            Response.Write("<script>alert('添加成功！');location='Admin_AdminList.aspx';</script>")
        End If
        ' Ending the response keeps the page markup from following the alert script.
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns True when the query yields at least one row, and closes the reader before returning.
    ''' </summary>
    Private Function HasRow(ByVal Sql As String, ByVal ParamArray Params As SqlClient.SqlParameter()) As Boolean
        Dim SqlObj As SqlClient.SqlDataReader = DbHelper.ExecuteReader(CommandType.Text, Sql, Params)
        HasRow = SqlObj.Read : SqlObj.Close()
    End Function

    Private Sub RunCommand(ByVal Sql As String, ByVal ParamArray Params As SqlClient.SqlParameter())
        ' The statement runs through ExecuteReader, and the reader is closed at once with its
        ' results discarded.
        DbHelper.ExecuteReader(CommandType.Text, Sql, Params).Close()
    End Sub
End Class
