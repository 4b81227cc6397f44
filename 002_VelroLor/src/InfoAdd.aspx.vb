' Handles a page for adding a record to the Info table. It first enforces posting-interval and
' daily limits, then resolves the city and category from the request. It then shows one of three
' template screens: a chooser from the infoadd1 template when the category still has
' subcategories, or when the city has sub-cities and no C parameter is given; otherwise the
' infoadd form. In the infoadd form, optional sections are switched on or off from the webset and
' VirSet cache settings. The nested Other class answers the template's custom labels with the
' category charge, the member's row and a random value.
Imports System.Xml
Imports VelroLor.Comm
Imports VelroLor.Data

Public Class _InfoAdd
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Label handler assigned to the template's OtherLabelObject. The page fills its fields before
    ''' each ShowTemplate call.
    ''' </summary>
    Public Class Other
        Public CategoryCharges As Integer
        Public Dt As DataTable
        Public UserField As String
        Public Rannum As String
        ''' <summary>
        ''' L is matched case-insensitively. For getuserdata, A is a column name without its u_
        ''' prefix, looked up in Dt.
        ''' </summary>
        Public Function OtherLabel(ByVal L, ByVal A) As String
            Dim T As String = ""
            Select Case LCase(L)
                Case "categorycharges"
                    T = CType(CategoryCharges, String)
                Case "getuserdata"
                    ' UserField holds comma-wrapped names. Columns U_ID and U_Name give
                    ' ",id,name,", so A = "name" matches ",name," and reads column u_name.
                    If InStr(UserField, "," & A & ",") > 0 Then
                        ' With no row, for example a guest or an unknown ID, numeric Int32 and
                        ' Decimal columns yield "0" and every other type yields an empty string,
                        ' so the form still renders.
                        If Dt.Rows.Count > 0 Then
                            T = Dt.Rows(0).Item("u_" & A).ToString
                        Else
                            If Dt.Columns.Item("u_" & A).DataType.FullName.ToLower = "system.int32" Or Dt.Columns.Item("u_" & A).DataType.FullName.ToLower = "system.decimal" Then
                                T = "0"
                            Else
                                T = ""
                            End If
                        End If
                    Else
                        ' Names not found in UserField return an inline message instead of a
                        ' value.
                        T = "未找到会员字段" & Chr(-24144) & A & Chr(-24143)
                    End If
                Case "getrannum"
                    T = Rannum
                Case Else
                    ' Unknown labels are rendered as red inline text.
                    T = "<font color=red>标签" & L & "无效</font>"
            End Select
            Return T
        End Function
    End Class
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        YTGlobal.CheckLogin("")

        Dim Template As String, T As VelroLor.Comm.Template
        Dim Head, TopHtml, BottomHtml, Html As String, IPArr() As String
        Dim I As Integer, N As XmlDocument, CID, RootID, PID, RID As Integer
        Dim CName, CPath, TName, TPath As String, UserID As Integer, SQL As String
        Dim CC, LID As Integer, TRID As Integer, RootTID As Integer

        ' A UserID above 0 selects the member limits below. Otherwise the guest limit by IP
        ' applies.
        UserID = YTGlobal.Strint(Session(Configuration.ConfigurationManager.AppSettings("CacheName") + "_UserID"))

        ' Prefix shared by both interval checks. The caller appends the limit in seconds, so any
        ' post newer than that limit counts.
        SQL = "Select Top 1 I_ID From [" + Configuration.ConfigurationManager.AppSettings("TablePrefix") + "Info] Where DateDiff(s,I_AddDate,GetDate())<"
        If UserID > 0 Then
            ' webset(49) is the member interval in seconds. Zero or less disables the check.
            If YTGlobal.Strint(YTGlobal.GetCache("webset")(49)) > 0 Then
                If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, SQL & YTGlobal.Strint(YTGlobal.GetCache("webset")(49)) & " And I_UserID=" & CType(UserID, String))) > 0 Then
                    YTGlobal.ShowErr("信息发布间隔时间为 " & YTGlobal.GetCache("webset")(49) & " 秒,请稍候发布！")
                End If
            End If
            If YTGlobal.Strint(YTGlobal.GetCache("webset")(54)) > 0 Then
                ' Counts this member's posts dated from the start of today. When the count reaches
                ' webset(54), posting is refused. For example, a limit of 5 with 5 posts today
                ' blocks.
                If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(I_ID) From [" & Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Info] Where I_AddDate>='" & CType(System.DateTime.Today, String) & "' And I_UserID=" & CType(UserID, String))) >= YTGlobal.Strint(YTGlobal.GetCache("webset")(54)) Then
                    YTGlobal.ShowErr("会员每天最多发布 " & YTGlobal.GetCache("webset")(54) & " 条信息！")
                End If
            End If
        Else
            If YTGlobal.Strint(YTGlobal.GetCache("webset")(50)) > 0 Then
                ' Guest posts are matched on I_UserID=1 plus the client IP. Single quotes in the
                ' IP are doubled before it goes into the SQL literal.
                If Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, SQL & YTGlobal.Strint(YTGlobal.GetCache("webset")(50)) & " And I_IP='" & Replace(YTGlobal.getIP(), "'", "''") & "' And I_UserID=1")) > 0 Then
                    YTGlobal.ShowErr("信息发布间隔时间为 " & YTGlobal.GetCache("webset")(50) & " 秒,请稍候发布！")
                End If
            End If
        End If

        CName = ""
        CPath = ""
        ' GetCID and CheckTID fill the name, path, parent and root variables through their
        ' by-reference arguments.
        YTGlobal.GetCID(CID, CPath, PID, CName, RootID)
        TName = ""
        TPath = ""
        TRID = YTGlobal.Strint(Request.QueryString("TID"))
        YTGlobal.CheckTID(TRID, TPath, RID, TName, RootTID)

        CC = 0

        ' A nonzero C parameter skips the city chooser further down.
        LID = YTGlobal.Strint(Request.QueryString("C"))

        ' Finds the category charge by walking the category path from its deepest listed ID
        ' upward.
        IPArr = Split(TPath, ",")
        N = YTGlobal.LoadCacheList("category")
        ' The last element and the first two are skipped. If TPath splits into five pieces
        ' (indices 0–4), index 3 is read, then index 2. The first charge above zero wins, and CC
        ' stays 0 if none is found.
        For I = UBound(IPArr) - 1 To 2 Step -1
            ' Every visited ID needs a category node with a t_money attribute, or this lookup
            ' throws.
            CC = CInt(N.DocumentElement.SelectSingleNode("category[@t_id='" + IPArr(I) + "']").Attributes("t_money").Value)
            If CC > 0 Then
                Exit For
            End If
        Next
        IPArr = Nothing

        T = New VelroLor.Comm.Template
        T.CID = CID
        T.CPath = CPath
        T.CPID = PID
        T.CName = CName
        T.CRootID = RootID
        T.TID = TRID
        T.TPath = TPath
        T.TPID = RID
        T.TName = TName
        T.TRootID = RootTID

        ' The chosen category still has children, so the subcategory chooser is shown instead of
        ' the form.
        If N.DocumentElement.SelectSingleNode("category[@t_pid='" + CType(TRID, String) + "']") Is Nothing = False Then

            N = Nothing
            Template = T.LoadTemplate("infoadd1")
            If Template = "" Then
                T = Nothing
                YTGlobal.ShowErr("模板文件丢失！")
            End If
            ' Template sections are separated by ∮. This screen uses sections 0–3, which hold the
            ' head, top, bottom and body.
            IPArr = Split(Template, "∮")
            If UBound(IPArr) < 3 Then
                T = Nothing
                IPArr = Nothing
                YTGlobal.ShowErr("模板文件错误！")
            End If
            Head = IPArr(0)
            TopHtml = IPArr(1)
            BottomHtml = IPArr(2)
            Html = IPArr(3)
            IPArr = Nothing
            T.OtherLabelObject = New Other
            T.OtherLabelObject.CategoryCharges = CC

            ' The page head is built first from sections 0–2, then the body is rendered with the
            ' same label handler.
            Response.Write(T.ShowTemplate("", YTGlobal.Head(T, Head, TopHtml, BottomHtml)))

            Response.Write(T.ShowTemplate("", Html))
            T.OtherLabelObject = Nothing
            T = Nothing


            Exit Sub
        End If



        N = YTGlobal.LoadCacheList("City")
        ' The city has sub-cities and no C parameter was given, so the infoadd1 template is shown
        ' with section 4 as its body.
        If N.DocumentElement.SelectSingleNode("city[@c_pid='" + CType(CID, String) + "']") Is Nothing = False And LID = 0 Then
            N = Nothing
            Template = T.LoadTemplate("infoadd1")
            If Template = "" Then
                T = Nothing
                YTGlobal.ShowErr("模板文件丢失！")
            End If
            IPArr = Split(Template, "∮")
            If UBound(IPArr) < 3 Then
                IPArr = Nothing
                T = Nothing
                YTGlobal.ShowErr("模板文件错误！")
            End If
            Head = IPArr(0)
            TopHtml = IPArr(1)
            BottomHtml = IPArr(2)
            Html = IPArr(4)
            IPArr = Nothing
            T.OtherLabelObject = New Other
            T.OtherLabelObject.CategoryCharges = CC

            Response.Write(T.ShowTemplate("", YTGlobal.Head(T, Head, TopHtml, BottomHtml)))

            Response.Write(T.ShowTemplate("", Html))
            T.OtherLabelObject = Nothing
            T = Nothing
            Exit Sub
        End If
        N = Nothing

        Dim Dt As DataTable

        ' When no row matches, the table still carries its columns. Both UserField and the
        ' defaults in OtherLabel depend on this.
        Dt = DbHelper.ExecuteDataset("Select * From [" + Configuration.ConfigurationManager.AppSettings("TablePrefix") + "User] Where U_ID=" + CType(UserID, String)).Tables(0)

        If Dt.Rows.Count > 0 Then
            ' A U_Mark above 1 refuses the page with a locked-account message.
            If Dt.Rows(0)("U_Mark") > 1 Then
                Dt.Dispose()
                Dt = Nothing
                T = Nothing
                YTGlobal.ShowErr("您的帐号已被管理员锁定，请与管理员联系！")
            End If
        End If

        Dim UserField As String

        ' Builds the comma-wrapped column list, then lowercases it and strips each leading "u_".
        ' For example, ",U_ID,U_Name," becomes ",id,name,".
        UserField = ","
        For I = 0 To Dt.Columns.Count - 1
            UserField = UserField + Dt.Columns.Item(I).ColumnName + ","
        Next
        UserField = Replace(LCase(UserField), ",u_", ",")

        Template = T.LoadTemplate("infoadd")
        If Template = "" Then
            Dt.Dispose()
            Dt = Nothing
            T = Nothing
            YTGlobal.ShowErr("模板文件丢失！")
        End If
        ' The form template needs nine sections. Section 3 is the body, and sections 4–8 fill its
        ' placeholders {@html(1)@} through {@html(5)@}.
        IPArr = Split(Template, "∮")
        If UBound(IPArr) < 8 Then
            Dt.Dispose()
            Dt = Nothing
            IPArr = Nothing
            T = Nothing
            YTGlobal.ShowErr("模板文件错误！")
        End If

        ' Guest settings decide each optional section. An enabled flag splices the matching
        ' section in, and otherwise the placeholder is removed so no marker is left in the output.
        If UserID = 0 Then
            If YTGlobal.GetCache("webset")(36) = "1" Then
                IPArr(3) = Replace(IPArr(3), "{@html(1)@}", IPArr(4))
            Else
                IPArr(3) = Replace(IPArr(3), "{@html(1)@}", "")
            End If
            If YTGlobal.GetCache("webset")(42) = "1" Then
                IPArr(3) = Replace(IPArr(3), "{@html(2)@}", IPArr(5))
            Else
                IPArr(3) = Replace(IPArr(3), "{@html(2)@}", "")
            End If
            If YTGlobal.GetCache("webset")(34) <> "0" And YTGlobal.GetCache("webset")(30) = "0" Then
                IPArr(3) = Replace(IPArr(3), "{@html(3)@}", IPArr(6))
            Else
                IPArr(3) = Replace(IPArr(3), "{@html(3)@}", "")
            End If
            If YTGlobal.GetCache("webset")(28) = "1" Then
                IPArr(3) = Replace(IPArr(3), "{@html(4)@}", IPArr(7))
            Else
                IPArr(3) = Replace(IPArr(3), "{@html(4)@}", "")
            End If
            If YTGlobal.GetCache("webset")(23) = "1" Then
                IPArr(3) = Replace(IPArr(3), "{@html(5)@}", IPArr(8))
            Else
                IPArr(3) = Replace(IPArr(3), "{@html(5)@}", "")
            End If
        Else
            ' Member settings use different webset indices. The first three sections also require
            ' the matching VirSet entry to be "0".
            If YTGlobal.GetCache("webset")(35) = "1" And YTGlobal.GetCache("VirSet")(5) = "0" Then
                IPArr(3) = Replace(IPArr(3), "{@html(1)@}", IPArr(4))
            Else
                IPArr(3) = Replace(IPArr(3), "{@html(1)@}", "")
            End If
            If YTGlobal.GetCache("webset")(41) = "1" And YTGlobal.GetCache("VirSet")(6) = "0" Then
                IPArr(3) = Replace(IPArr(3), "{@html(2)@}", IPArr(5))
            Else
                IPArr(3) = Replace(IPArr(3), "{@html(2)@}", "")
            End If
            If YTGlobal.GetCache("webset")(33) <> "0" And YTGlobal.GetCache("VirSet")(7) = "0" And YTGlobal.GetCache("webset")(29) = "0" Then
                IPArr(3) = Replace(IPArr(3), "{@html(3)@}", IPArr(6))
            Else
                IPArr(3) = Replace(IPArr(3), "{@html(3)@}", "")
            End If
            If YTGlobal.GetCache("webset")(27) = "1" Then
                IPArr(3) = Replace(IPArr(3), "{@html(4)@}", IPArr(7))
            Else
                IPArr(3) = Replace(IPArr(3), "{@html(4)@}", "")
            End If
            If YTGlobal.GetCache("webset")(22) = "1" Then
                IPArr(3) = Replace(IPArr(3), "{@html(5)@}", IPArr(8))
            Else
                IPArr(3) = Replace(IPArr(3), "{@html(5)@}", "")
            End If
        End If


        Head = IPArr(0)
        TopHtml = IPArr(1)
        BottomHtml = IPArr(2)
        Html = IPArr(3)
        IPArr = Nothing

        ' The full label state is set here, including the member row, the UserField list and a
        ' fresh random value exposed through getrannum.
        T.OtherLabelObject = New Other
        T.OtherLabelObject.CategoryCharges = CC
        T.OtherLabelObject.Dt = Dt
        T.OtherLabelObject.UserField = UserField
        T.OtherLabelObject.Rannum = YTGlobal.GetRanNum
        Dt.Dispose()
        Dt = Nothing
        Response.Write(T.ShowTemplate("", YTGlobal.Head(T, Head, TopHtml, BottomHtml)))

        Response.Write(T.ShowTemplate("", Html))

        ' Label state is released once both ShowTemplate calls have written their output.
        T.OtherLabelObject.Dt.Dispose()
        T.OtherLabelObject.Dt = Nothing
        T.OtherLabelObject = Nothing
        T = Nothing
    End Sub

End Class
