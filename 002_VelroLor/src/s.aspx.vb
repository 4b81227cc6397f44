''' <summary>
''' Renders a single news item: it loads the row chosen by the ID query value, raises its popularity
''' count, resolves its city and category, and then either redirects to the item's external URL or
''' renders the "news" template. The template text is split on ∮ into head, script, style and body
''' sections, written in that order through Comm.Template. The nested Other class holds the news
''' row, the current user's row and a comma-wrapped list of user column names, and supplies the
''' values for the getnewsdata and getuserdata labels from them.
''' </summary>
Public Class _NEWS
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The ID goes through Strint, so only an integer is concatenated into both SQL statements
        ' below.
        Dim ID As Integer = Comm.YTGlobal.Strint(Request.QueryString("ID"))

        Comm.YTGlobal.CheckLogin()

        '预读新闻信息
        Dim Dt As System.Data.DataTable = Data.DbHelper.ExecuteDataset("Select N_ID,N_Title,N_CityID,N_CityPath,N_CategoryID,N_CategoryPath,N_Url,N_Previewpic,N_Text,N_Source,N_Author,N_Popularity,N_Tj,N_Hdp,N_RanNum,N_StartDate From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "News] Where N_Mark=0 And N_ID=" & ID).Tables(0)
        If Dt.Rows.Count = 0 Then
            Dt.Dispose()
            Dt = Nothing
            Comm.YTGlobal.ShowErr("新闻不存在！")
        End If

        '更新人气
        Dt.Rows(0)("N_Popularity") = Dt.Rows(0)("N_Popularity") + 1
        Data.DbHelper.ExecuteNonQuery("UpDate [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "News] Set N_Popularity=N_Popularity+1 Where N_ID=" & ID)

        'CID检查
        Dim CName As String = ""
        Dim CPath As String = ""
        ' City and category IDs come from the stored row, not the query; CheckCID and CheckNID
        ' fill the path, parent, name and root values through their ByRef arguments.
        Dim CID As Integer = Dt.Rows(0)("N_CityID")
        Dim CPID As Integer
        Dim CRootID As Integer
        Comm.YTGlobal.CheckCID(CID, CPath, CPID, CName, CRootID)

        'nid检查
        Dim NName As String = ""
        Dim NPath As String = ""
        Dim NID As Integer = Dt.Rows(0)("N_CategoryID")
        Dim NPID As Integer
        Dim NRootID As Integer
        Comm.YTGlobal.CheckNID(NID, NPath, NPID, NName, NRootID)

        '外网跳转
        If Dt.Rows(0)("N_Url").ToString <> "" Then
            Response.Write("<script>top.location='" & Dt.Rows(0)("N_Url").ToString & "';</script>")
            Response.End()
        End If

        ' The user is looked up from the session key built as CacheName plus "_UserID". When no
        ' user matches, UserDt still has its columns but no rows, and OtherLabel handles that
        ' case.
        Dim UserDt As System.Data.DataTable = Data.DbHelper.ExecuteDataset("Select * From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_Mark=1 And U_ID=" & Comm.YTGlobal.Strint(Session(Configuration.ConfigurationManager.AppSettings("CacheName") & "_UserID"))).Tables(0)
        Dim UserField As String = ","
        For fi As Integer = 0 To UserDt.Columns.Count - 1
            UserField &= UserDt.Columns(fi).ColumnName & ","
        Next
        ' Columns U_ID and U_Name give ",u_id,u_name," and then ",id,name,". Lookups therefore use
        ' names without the prefix, and the surrounding commas make each match exact.
        UserField = Replace(LCase(UserField), ",u_", ",")

        Dim T As New Comm.Template
        T.CID = CID
        T.CPath = CPath
        T.CPID = CPID
        T.CName = CName
        T.CRootID = CRootID
        T.NID = NID
        T.NPath = NPath
        T.NPID = NPID
        T.NName = NName
        T.NRootID = NRootID
        ' The template must yield at least four ∮-separated sections: head, script, style and
        ' body.
        Dim c() As String = Split(T.LoadTemplate("news"), "∮")
        If UBound(c) < 3 Then
            c = Nothing
            Dt.Dispose()
            Dt = Nothing
            UserDt.Dispose()
            UserDt = Nothing
            T = Nothing
            Comm.YTGlobal.ShowErr("模板文件错误！")
        End If

        Dim head As String = c(0)
        Dim jsfile As String = c(1)
        Dim css As String = c(2)
        Dim body As String = c(3)
        c = Nothing

        T.OtherLabelObject = New Other
        T.OtherLabelObject.Dt = Dt
        T.OtherLabelObject.UserDt = UserDt
        T.OtherLabelObject.UserField = UserField

        ' Only the local variables are cleared here; Other still holds the same table objects and
        ' reads rows from them during ShowTemplate below.
        Dt.Dispose()
        Dt = Nothing
        UserDt.Dispose()
        UserDt = Nothing

        ' The head is built by Head from the three header sections and written before the body.
        Response.Write(T.ShowTemplate("", Comm.YTGlobal.Head(T, head, jsfile, css)))

        Response.Write(T.ShowTemplate("", body))

        T.OtherLabelObject.Dt.Dispose()
        T.OtherLabelObject.UserDt.Dispose()
        T.OtherLabelObject.Dt = Nothing
        T.OtherLabelObject.UserDt = Nothing

        T.OtherLabelObject = Nothing
        T = Nothing
    End Sub

    Public Class Other
        Public Dt As System.Data.DataTable, UserDt As System.Data.DataTable, UserField As String
        ''' <summary>
        ''' L is the label name and A is the field argument. For getnewsdata, A must appear in the
        ''' fixed field list and is prefixed with N_, so "title" reads N_Title.
        ''' </summary>
        Public Function OtherLabel(ByVal L, ByVal A) As String
            Select Case L
                Case "getnewsdata" '获取新闻数据
                    If InStr(",id,title,cityid,citypath,categoryid,categorypath,url,previewpic,text,source,author,popularity,tj,hdp,rannum,startdate,", "," & A & ",") > 0 Then
                        Return Dt.Rows(0).Item("N_" & A).ToString
                    Else
                        ' An unknown field name is returned inside a message, wrapped in the two
                        ' Chr characters, instead of raising an error.
                        Return "未找到字段" & [Chr](-24144) & A & [Chr](-24143)
                    End If

                Case "getuserdata"
                    If InStr(UserField, "," & A & ",") > 0 Then
                        ' With no user row, decimal and int32 columns yield "0"; any other column
                        ' type falls through to the final empty-string return.
                        If UserDt.Rows.Count > 0 Then
                            Return UserDt.Rows(0).Item("u_" & A).ToString
                        Else
                            If (UserDt.Columns.Item("u_" & A).DataType.FullName.ToString.ToLower = "system.decimal") OrElse (UserDt.Columns.Item("u_" & A).DataType.FullName.ToString.ToLower = "system.int32") Then
                                Return "0"
                            End If
                        End If
                    Else
                        Return "未找到会员字段" & [Chr](-24144) & A & [Chr](-24143)
                    End If
                Case Else
                    ' Any other label name is returned unchanged.
                    Return L
            End Select
            Return ""
        End Function
    End Class

End Class
