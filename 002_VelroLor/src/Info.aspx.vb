Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Renders the public detail page for one listing. It reads the listing by the ID in the query
''' string and stops with an error if the listing is missing or its mark is not 1. It then resolves
''' the listing's category and city, loads a four-part template, counts the view, and loads both the
''' listing's owner and the logged-in visitor. These tables are handed to a nested Other object
''' whose OtherLabel method resolves per-field labels while the template is rendered. Every failure
''' path calls ShowErr and then Response.End, so later steps can assume the earlier lookups
''' succeeded.
''' </summary>
Public Class _Info
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CheckLogin("")

        ' The session key is the configured CacheName followed by "_UserID"; the value is
        ' converted with Strint before use.
        Dim P_UserID As Integer = Strint(Web.HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") + "_UserID"))

        Dim CID As Integer = Strint(Request.QueryString("ID"))

        '-------------------------------------------------------
        '取主信息
        '-------------------------------------------------------
        Dim SQLstr As String = ",userid,id,cityid,citypath,categoryid,categorypath,title,startdate,stopdate,text,pic,pics,previewpic,mark,top,bidding,biddingstopdate,color,optional,rannum,realname,email,qq,tel,ip,popularity,adddate,int_1,int_2,int_3,int_4,int_5,int_6,int_7,int_8,int_9,int_10,int_11,int_12,int_13,int_14,int_15,str_1,str_2,str_3,str_4,str_5,str_6,str_7,str_8,str_9,str_10,str_11,str_12,str_13,str_14,str_15,numeric_1,numeric_2,numeric_3,numeric_4,numeric_5,longstr_1,longstr_2,pic_1,text_1,text_2,date_1,date_2,"
        ' Strips the leading and trailing commas of the list. For example ",userid,id," becomes
        ' "userid,id", and the next line turns that into "I_userid,I_id".
        SQLstr = Mid(SQLstr, 2, Len(SQLstr) - 2)
        SQLstr = "I_" + Replace(SQLstr, ",", ",I_")
        Dim InfoDt As DataTable
        InfoDt = DbHelper.ExecuteDataset("Select " & SQLstr & " From [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_ID=" & CID).Tables(0)
        If InfoDt.Rows.Count = 0 Then
            InfoDt.Dispose()
            InfoDt = Nothing
            ShowErr("该信息不存在！")
            Response.End()
        End If
        ' Only listings whose I_Mark is exactly 1 are shown; any other value gets the "under
        ' review" message.
        If InfoDt.Rows(0)("I_Mark") <> 1 Then
            InfoDt.Dispose()
            InfoDt = Nothing
            ShowErr("该信息审核中！")
            Response.End()
        End If
        '-------------------------------------------------------
        'End

        '-------------------------------------------------------
        '取分类信息
        '-------------------------------------------------------
        Dim T_Name As String = ""
        Dim T_Path As String = ""
        Dim TID As Integer = CInt(InfoDt.Rows(0)("I_CategoryID"))
        Dim T_PID As Integer = 0
        Dim T_RootID As Integer = 0
        ' The defaults above are passed with the category ID, and whatever the variables hold
        ' afterwards is copied onto the template below; the city block follows the same pattern
        ' with CheckCID.
        CheckTID(TID, T_Path, T_PID, T_Name, T_RootID)
        '-------------------------------------------------------
        'End

        '-------------------------------------------------------
        '取城市信息
        '-------------------------------------------------------
        Dim C_Name As String = ""
        Dim C_Path As String = ""
        Dim CityID As Integer = CInt(InfoDt.Rows(0)("I_CityID"))
        Dim C_PID As Integer = 0
        Dim C_RootID As Integer = 0
        CheckCID(CityID, C_Path, C_PID, C_Name, C_RootID)
        '-------------------------------------------------------
        'End

        '-------------------------------------------------------
        '创建模板
        '-------------------------------------------------------
        Dim Template As New Template

        Template.CID = CityID
        Template.CPath = C_Path
        Template.CPID = C_PID
        Template.CName = C_Name
        Template.CRootID = C_RootID

        Template.TID = TID
        Template.TPath = T_Path
        Template.TPID = T_PID
        Template.TName = T_Name
        Template.TRootID = T_RootID

        ' The template text is split on "∮" and must yield at least four parts, so UBound must be
        ' 3 or more. The parts are the page head, the banner, the main body and the bottom, in
        ' that order.
        Dim TemplateArr() As String = Split(Template.LoadTemplate("info"), "∮")
        If UBound(TemplateArr) < 3 Then
            InfoDt.Dispose()
            InfoDt = Nothing

            TemplateArr = Nothing
            Template = Nothing

            ShowErr("模板文件错误！")
            Response.End()
        End If
        Dim HTML As String = TemplateArr(0)
        Dim bannerhtml As String = TemplateArr(1)
        Dim commainhtml As String = TemplateArr(2)
        Dim bottomhtml As String = TemplateArr(3)
        TemplateArr = Nothing
        '-------------------------------------------------------
        'End

        '-------------------------------------------------------
        '更新浏览量
        '-------------------------------------------------------
        Dim UserID As Integer = CInt(InfoDt.Rows(0)("I_UserID"))
        ' The in-memory row is incremented along with the database, so the page rendered now shows
        ' a count that includes this view.
        InfoDt.Rows(0)("I_Popularity") = InfoDt.Rows(0)("I_Popularity") + 1
        Call DbHelper.ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "Info] Set I_Popularity=I_Popularity+1 Where I_ID=" & CID)
        '-------------------------------------------------------
        'End

        '-------------------------------------------------------
        '取会员资料
        '-------------------------------------------------------
        Dim UserDt As DataTable
        ' The owner must exist with U_Mark=1; otherwise the page ends with a member-parameter
        ' error.
        UserDt = DbHelper.ExecuteDataset("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_Mark=1 And U_ID=" & UserID).Tables(0)
        If UserDt.Rows.Count = 0 Then
            UserDt.Dispose()
            UserDt = Nothing

            InfoDt.Dispose()
            InfoDt = Nothing

            Template = Nothing
            ShowErr("会员参数错误！")
            Response.End()
        End If

        '-------------------------------------------------------
        'End

        '-------------------------------------------------------
        '取当前登陆会员资料
        '-------------------------------------------------------
        Dim UserField As String = ","
        ' Builds a comma-wrapped, lower-cased list of the user table's column names with the "u_"
        ' prefix removed. For example, columns U_ID and U_Name give ",u_id,u_name," and then
        ' ",id,name,".
        For J As Integer = 0 To UserDt.Columns.Count - 1
            UserField = UserField & UserDt.Columns(J).ColumnName & ","
        Next
        UserField = Replace(LCase(UserField), ",u_", ",")
        Dim LoginUserDt As DataTable
        ' A visitor who is not logged in, or whose account is not marked 1, gets an empty table
        ' here. OtherLabel handles that case when it reads "getuserdata" labels.
        LoginUserDt = DbHelper.ExecuteDataset("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_Mark=1 And U_ID=" & P_UserID).Tables(0)
        If LoginUserDt.Rows.Count = 0 Then
            P_UserID = 0
        End If
        '-------------------------------------------------------
        'End

        '-------------------------------------------------------
        '生成页面
        '-------------------------------------------------------
        Template.OtherLabelObject = New Other
        Template.OtherLabelObject.InfoDt = InfoDt
        Template.OtherLabelObject.UserDt = LoginUserDt
        Template.OtherLabelObject.InfoUserDt = UserDt
        Template.OtherLabelObject.UserField = UserField
        ' Other keeps its own references to these tables, so the local variables can be released
        ' here while OtherLabel still reads the rows through Other's fields.
        LoginUserDt.Dispose()
        LoginUserDt = Nothing

        UserDt.Dispose()
        UserDt = Nothing
        InfoDt.Dispose()
        InfoDt = Nothing

        ' The head, banner and main parts are combined by Head and rendered first; the bottom part
        ' is rendered and written separately after them.
        Response.Write(Template.ShowTemplate("", Head(Template, HTML, bannerhtml, commainhtml)))
        Response.Write(Template.ShowTemplate("", bottomhtml))
        '-------------------------------------------------------
        'End

        Template.OtherLabelObject.InfoDt.Dispose()
        Template.OtherLabelObject.UserDt.Dispose()
        Template.OtherLabelObject.InfoUserDt.Dispose()
        Template.OtherLabelObject.InfoDt = Nothing
        Template.OtherLabelObject.UserDt = Nothing
        Template.OtherLabelObject.InfoUserDt = Nothing
        Template.OtherLabelObject = Nothing
        Template = Nothing

    End Sub
    ''' <summary>
    ''' Serves as the template's label resolver for this page, holding the listing, the listing's
    ''' owner and the logged-in visitor as public fields.
    ''' </summary>
    Public Class Other
        ''' <summary>
        ''' L selects the source table and A is the field name without its prefix. "getinfodata"
        ''' reads the I_ column of the listing, "getinfouserdata" reads the owner's u_ column, and
        ''' "getuserdata" reads the visitor's u_ column. Any other L is returned unchanged.
        ''' </summary>
        Public Function OtherLabel(ByVal L, ByVal A) As String
            OtherLabel = ""

            If L = "getinfodata" Then
                ' Columns.Contains on a DataColumnCollection is case-insensitive, so "I_" + a
                ' lower-case name still matches the column.
                If InfoDt.Columns.Contains("I_" & A) Then
                    OtherLabel = InfoDt.Rows(0).Item("I_" & A).ToString
                Else

                    ' For an unknown field the result is a not-found message that contains the
                    ' requested name rather than an empty string.
                    OtherLabel = "未找到字段" & Chr(-24144) & A & Chr(-24143)
                End If
            ElseIf L = "getinfouserdata" Then
                If InfoUserDt.Columns.Contains("u_" & A) Then
                    If InfoUserDt.Rows.Count > 0 Then
                        OtherLabel = InfoUserDt.Rows(0).Item("u_" & A).ToString
                    Else
                        ' When there is no row, Decimal and Int32 columns yield "0" and every
                        ' other type yields the empty string set at the top.
                        If InfoUserDt.Columns.Item("u_" & A).DataType.FullName.ToString.ToLower <> "system.decimal" AndAlso InfoUserDt.Columns.Item("u_" & A).DataType.FullName.ToString.ToLower <> "system.int32" Then
                            Exit Function
                        End If
                        OtherLabel = "0"
                    End If
                Else
                    OtherLabel = "未找到会员字段" & Chr(-24144) & A & Chr(-24143)
                End If
            ElseIf L = "getuserdata" Then
                If UserDt.Columns.Contains("u_" & A) Then
                    If UserDt.Rows.Count > 0 Then
                        OtherLabel = UserDt.Rows(0).Item("u_" & A).ToString
                    Else
                        ' This is the usual path for a visitor who is not logged in, since
                        ' LoginUserDt is then empty.
                        If UserDt.Columns.Item("u_" & A).DataType.FullName.ToString.ToLower <> "system.decimal" AndAlso UserDt.Columns.Item("u_" & A).DataType.FullName.ToString.ToLower <> "system.int32" Then
                            Exit Function
                        End If
                        OtherLabel = "0"
                    End If
                Else
                    OtherLabel = "未找到会员字段" & Chr(-24144) & A & Chr(-24143)
                End If
            Else
                OtherLabel = L
            End If
        End Function
        Public InfoDt As DataTable
        Public UserDt As DataTable
        Public InfoUserDt As DataTable
        Public UserField As String
    End Class
End Class
