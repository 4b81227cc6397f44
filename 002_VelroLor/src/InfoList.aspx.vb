Imports VelroLor.Comm.YTGlobal,System.Data.SqlClient,VelroLor.Data.DbHelper,System.Configuration.ConfigurationManager
Partial Class Admin_InfoList : Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared by all four methods. SqlStr holds the list's WHERE clause from Page_Load, and
    ''' bindData reuses it. Url carries the current filters so that Del and Save can send the
    ''' browser back to the same filtered view.
    ''' </summary>
    Dim SqlStr,Url As String,CID As Int32,CPath As String="",CPID As Int32,CName As String="",CRootID As Int32
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' CID and CPath are filled in before the login check because CheckLogin takes both of
        ' them.
        CID=Strint(Request.QueryString("CID")):CheckCID(CID, CPath,CPID,CName,CRootID)
        VelroLor.Comm.Admin.CheckLogin(CID, CPath)
        ' Holding any one of these codes is enough to open the list. Del and Save each check a
        ' narrower code of their own.
        If Not VelroLor.Comm.Admin.CheckPermissions("28|29|30|31") Then Response.Write("您无权管理信息"):Response.End()
        Dim act As String
        Dim Singer,Mark,isUser As Object,Key As String
        Dim TID As Int32 = Strint(Request.QueryString("TID"))
        Dim TPath As String = ""
        Dim Name As String = ""
        Dim TPID,TRootID As Int32
        CheckTID(TID, TPath, TPID, Name, TRootID)
        Key=ReplaceTitle(Request.QueryString("Key"))
        Singer=Strint(Request.QueryString("Top")) : Mark=Strint(Request.QueryString("Mark")) : Dim Bidding As Object=Strint(Request.QueryString("Bidding"))
        isUser=Strint(Request.QueryString("IsUser")) : Dim UserID As Object=Strint(Request.QueryString("UserID"))
        CityID.Value = CID : TypeID.Value = TID
        ' Url rebuilds the query string from the parsed values. For example, CID 3 with an empty
        ' key gives "?CID=3&TID=0&Top=0&Mark=0&Bidding=0&IsUser=0&UserID=0&Key=". The key is
        ' URL-encoded as GB2312.
        Url = "?CID=" & CID & "&TID=" & TID & "&Top=" & Singer & "&Mark=" & Mark & "&Bidding=" & Bidding & "&IsUser=" & isUser & "&UserID=" & UserID & "&Key=" & System.Web.HttpUtility.UrlEncode(Key, System.Text.Encoding.GetEncoding("GB2312"))
        act=ReplaceTitle(Request.QueryString("act")).ToLower        
        ' Both actions end the response, so the list filter and count query never run for them.
        If act="del" Then Me.Del() : Response.End()
        If act="save" Then Me.Save() : Response.End()
        ' These join conditions tie each info row to its user and category row.
        SqlStr="I_UserID=U_ID And I_CategoryID=T_ID"
        ' The prefix match means that choosing a city or category also includes every row whose
        ' path starts with that path.
        If CID>0 Then SqlStr &=" And I_CityPath Like '" & CPath & "%'"
        If TID>0 Then SqlStr &=" And I_CategoryPath Like '" & TPath & "%'" 
        If Singer=1 Then SqlStr &=" And I_Top=1" : Top.Checked=True
        If UserID>0 Then SqlStr &=" And I_UserID="&UserID
        If Bidding=1 Then SqlStr &=" And I_Bidding>0" : Me.Bidding.Checked=True    
        ' Mark 1 shows rows with I_Mark 0, Mark 2 shows rows with I_Mark 1, and any other value
        ' shows both. Rows with I_Mark of 2 or more, which Del produces, stay hidden.
        If Mark=1 Then
            SqlStr &=" And I_Mark=0" : Me.Mark.items.findByValue("1").selected=True
        ElseIf Mark=2 Then
            SqlStr &=" And I_Mark=1" : Me.Mark.items.findByValue("2").selected=True
        Else
            SqlStr &=" And I_Mark<2"
        End If
        ' IsUser 1 keeps only rows posted by user ID 1, IsUser 2 keeps all other users, and any
        ' other value adds no condition.
        If isUser=1 Then
            SqlStr &=" And I_UserID=1" : Me.isUser.items.findByValue("1").selected=True
        ElseIf isUser=2 Then
            SqlStr &=" And I_UserID>1" : Me.isUser.items.findByValue("2").selected=True
        End If
        ' Single quotes in the key are doubled before it goes inside the LIKE literal.
        If Key<>"" Then SqlStr &=" And I_Title Like '%" & Replace(Key, "'", "''") & "%'" : Me.Key.Text=Key
        PageUrl.Value=Url
        ' RecordCount must be set here, because bindData passes it to YT_Page as @Counts.
        YTPage.RecordCount=Convert.ToInt32(ExecuteScalar(CommandType.Text,"Select Count(I_ID) From ["&appSettings("TablePrefix")&"Info],["&appSettings("TablePrefix")&"User],["&appSettings("TablePrefix")&"Category] Where "&SqlStr))
    End Sub
    ''' <summary>
    ''' Fetches one page of rows through the YT_Page stored procedure, using the SqlStr filter and
    ''' YTPage's page size and index.
    ''' </summary>
    Sub bindData(Sender as Object,e as EventArgs)     
        Admin_InfoList_Repeater.DataSource=ExecuteReader(CommandType.StoredProcedure,"YT_Page", _
            New SqlParameter("@Fieldstr","I_ID,I_Title,I_Top,I_Mark,I_StopDate,I_CategoryID,I_Bidding,I_BiddingStopDate,I_PreviewPic,I_Pics,U_ID,U_UserName,I_StartDate,I_IP,T_Name"), _
			New SqlParameter("@tblName","["&appSettings("TablePrefix")&"Info],["&appSettings("TablePrefix")&"User],["&appSettings("TablePrefix")&"Category]"), _
			New SqlParameter("@Where",SqlStr), _
			New SqlParameter("@Orderby"," Order By I_ID Desc"), _
			New SqlParameter("@pageSize",YTPage.PageSize), _
			New SqlParameter("@page",YTPage.CurrentPageIndex), _
			New SqlParameter("@Counts",YTPage.RecordCount)) 
        Admin_InfoList_Repeater.DataBind()
        ' The reader is closed only after DataBind has consumed it.
        CType(Admin_InfoList_Repeater.DataSource, IDataReader).Close()
    End Sub
    ''' <summary>
    ''' Deletes softly by adding 2 to I_Mark, so 0 becomes 2 and 1 becomes 3. The I_Mark&lt;2
    ''' condition stops a row from being raised twice.
    ''' </summary>
    Sub Del()
        If Not VelroLor.Comm.Admin.CheckPermissions("29") Then Response.Write("您无权删除信息;"):Response.End()
        Dim IDStr As String=ReplaceTitle(Replace(Request.QueryString("ID")," ",""))
		Dim IDList() As String = Split(IDStr, ",")
		For Index As Int32 = 0 To UBound(IDList)
            ' If any entry converts to zero, as in "5,abc", the method returns without updating or
            ' redirecting.
            If Strint(IDList(Index))=0 Then IDList = Nothing : Exit Sub
            ' Each entry is rewritten in integer form, so " 7 , 12" becomes "7,12".
            IDList(Index) = CStr(Strint(IDList(Index)))
        Next : IDStr = Join(IDList, ",") : IDList = Nothing
        SqlStr="UpDate ["&appSettings("TablePrefix")&"Info] Set I_Mark=I_Mark+2 Where I_Mark<2 And I_ID in (" & IDStr & ")"
        If CID>0 Then SqlStr &=" And I_CityPath Like '" & CPath & "%'"
        ExecuteNonQuery(SqlStr) : Response.Write("<script>location='" & Url & "';</script>") : Response.End()
    End Sub
    ''' <summary>
    ''' For each posted ID, updates I_Mark and I_StopDate from the form fields Mark_ID and
    ''' StopDate_ID.
    ''' </summary>
    Sub Save()
        If Not VelroLor.Comm.Admin.CheckPermissions("31") Then Response.Write("您无权审核或修改信息有效期！"):Response.End()
        Dim IDStr As String=ReplaceTitle(Replace(Request.Form("ID")," ",""))
        Dim IDList() As String = Split(IDStr, ",") : Dim Mark As Int32,StopDate As Date
        For Index As Int32 = 0 To UBound(IDList)
            Dim ID As Int32 = Strint(IDList(Index))
            If ID>0 Then
                SqlStr="Select I_Mark,I_StopDate,I_Bidding,I_BiddingStopDate From ["&appSettings("TablePrefix")&"Info] Where I_ID="&ID
                ' When no row matches, for instance one outside the selected city, the loop body
                ' never runs and nothing is updated.
                If CID>0 Then SqlStr &=" And I_CityPath Like '" & CPath & "%'"
                Dim SDR As SqlDataReader=ExecuteReader(CommandType.Text,SqlStr)
                Try
                While SDR.Read():Dim UpDateSql As String
                    ' Any non-zero posted mark is stored as 1.
                    Mark=Strint(Request.Form("Mark_"&ID)) : If Mark<> 0 Then Mark=1
                    UpDateSql="I_Mark="&Mark
                    ' If the posted value cannot be converted to a Date, this line throws and the
                    ' redirect never happens.
                    StopDate=Request.Form("StopDate_"&ID)
                    ' For bidding rows the stop date is never set earlier than the bidding stop
                    ' date. If bidding ends on day 20 and the form posts day 10, day 20 is kept.
                    If SDR("I_Bidding")>0 Then
						If SDR("I_BiddingStopDate")>StopDate Then
                            UpDateSql &=",I_StopDate='"&SDR("I_BiddingStopDate")&"'"
						Else
                            UpDateSql &=",I_StopDate='" & StopDate & "'"
					    End If
					Else
                        UpDateSql &=",I_StopDate='" & StopDate & "'"						
                    End If
                    ExecuteNonQuery("UpDate ["&appSettings("TablePrefix")&"Info] Set " & UpDateSql & " Where I_ID="&ID)
                End While
                Finally
                    ' The reader is closed even when an update throws.
                    SDR.close()
                End Try
            End If
        Next : IDList = Nothing
        ' Returns to the filtered list via a client-side redirect.
        Response.Write("<script>location='" & Url & "';</script>") : Response.End()
    End Sub
End Class
