Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Configuration

Partial Class Admin_ProductCategory
    Inherits System.Web.UI.Page
    Dim XMLDoc As XmlDocument=YTGlobal.LoadCacheList("ProductCategory")
	Dim Dr As SqlDataReader
    Dim Errstr,T_ID(), Path As String
	Dim Node As XmlNode
    Dim ThisID, TID As Integer
    Dim TPath As String = ""
	Dim TPID As Integer
	Dim TName As String = ""
    Dim TRootID As Integer

    Protected Sub Page_Load(ByVal sender As Object,ByVal e As EventArgs) Handles Me.Load
        
        Admin.CheckLogin()

        If Not Admin.CheckPermissions("")
            Response.write("您无权管理产品分类！")
            Exit Sub
        End If

		TID = Strint(Request.QueryString("TID"))
		
        ' CheckPID is handed TID together with TPath, TPID, TName and TRootID. The code below
        ' reads TPath as the parent's path and TRootID as its root.
        CheckPID(TID,TPath,TPID,TName,TRootID)

        ' Act is matched without regard to case. A missing or unknown value runs no action.
        Select Case ReplaceTitle(Request.QueryString("Act")).ToLower
            Case "add"
                Call Add()
            Case "edit"
                Call Edit()
            Case "del"
                Call Del()
            Case Else
        End Select
        ' Any non-empty Act, even an unknown one, ends the request here. The cached XML is rebuilt
        ' from the table ordered by T_OrderID, the script gathered in Errstr is written, and the
        ' response stops. So the listing below runs only when Act is absent.
        If Not string.IsNullOrEmpty(Request.QueryString("Act"))
            XMLDoc=Nothing
            DataToXml("Select * From [" & ConfigurationManager.AppSettings("TablePrefix") & "ProductCategory] Order By T_OrderID","ProductCategory","ProductCategoryList")
            erase T_ID
            Response.Write(Errstr)
            Response.End()
        End If


        Dim sResult As String = "" 
		If TID > 0 Then
            ' Split on commas, then read indices 2 to UBound-1. A path that splits into A,B,C,D
            ' and a trailing empty entry gives UBound 4, so only C and D become breadcrumb links.
            Dim ArrCp As String() = Split(TPath, ",")
			for i As Integer = 2 To  UBound(ArrCp) -1 
				 sResult  = sResult & " &gt; <a href=""?TID=" & ArrCp(i) & """>" 
                ' Each crumb's name is read from the cached XML, so every id in the path must have
                ' a productcategory node there.
                sResult=sResult & XMLDoc.DocumentElement.SelectSingleNode("productcategory[@t_id=" & ArrCp(i) & "]").Attributes("t_name").value
                sResult  = sResult + "</a> " 
			Next
            erase ArrCp
		End If
        Navigation.Text=sResult
		' Only direct children of TID are listed, selected by their t_pid attribute.
		ProductCategoryRepeater.DataSource = XMLDoc.DocumentElement.SelectNodes("productcategory[@t_pid=" & TID & "]")  
		ProductCategoryRepeater.DataBind()
        XMLDoc = Nothing
    End Sub 


    Sub Del()
        ' Spaces are stripped before splitting, so "3, 8" yields ids 3 and 8. Ids are processed in
        ' order. An unknown id stops the loop, but deletions already made for earlier ids stay.
        T_ID=Split(ReplaceTitle(Request.QueryString("T_ID")).Replace(" ",""),",")
        For Each ID As String In T_ID
            ThisID = Strint(ID)
            Node = XMLDoc.DocumentElement.SelectSingleNode("productcategory[@t_id='" & ThisID & "']")
		    If Node Is Nothing Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
			    Exit Sub
		    Else
                TPID = node.Attributes("t_pid").value
                Path = Node.Attributes("t_path").value
			    Node = Nothing
			    ' Because every path ends with a comma, Like 'X,3,%' removes category 3 and every
			    ' descendant such as 'X,3,8,' but not a sibling like 'X,31,'.
			    ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ProductCategory] Where T_Path Like '" & Path & "%'")
                Dr = ExecuteReader(CommandType.Text,"Select P_RanNum,P_ID From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where P_CategoryPath Like '" & Path & "%'")
			    If Dr.HasRows Then
				    Do While Dr.Read
                        ' Before the products under the deleted path are removed, each product's
                        ' P_RanNum is used to set F_Dy=0 on its UpFile rows.
                        ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Set F_Dy=0 Where F_RanNum='" & Dr("P_RanNum") & "'")
				    Loop
                    ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComProduct] Where P_CategoryPath Like '" & Path & "%'")
			    End If
			    Dr.Close
            End If
        Next
        
        Errstr = "<script>alert('删除成功!');location='Admin_ProductCategory.aspx?TID=" & TPID & "';</script>"

	End Sub

    Sub Add()
		dim CountRows As Integer = Strint(Request.Form("CountRows")), AddedNames As New List(Of String)
        ' The loop runs to CountRows inclusive, so CountRows=2 reads Name_0, Name_1 and Name_2.
        for i As Integer=0 to CountRows
            dim Name as String=ReplaceTitle(Request.Form("Name_"& i)).Replace("&nbsp;","")
            dim OrderID as integer=Strint(Request.Form("OrderID_"& i))
            If Name <> "" Then
                ' XMLDoc is not refreshed during the loop. AddedNames is what stops the same name
                ' from being inserted twice in one post under the same parent.
                If Xmldoc.DocumentElement.SelectSingleNode("productcategory[@t_pid='" & TID & "'][@t_name='" & Name &"']") Is Nothing AndAlso Not AddedNames.Contains(Name) Then
                    AddedNames.Add(Name)
                 ' This ExecuteNonQuery overload is given ThisID, and the next statements use
                 ' ThisID as the new row's id.
                 ExecuteNonQuery(ThisID,"Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "ProductCategory] (T_Pid,T_Path,T_Name,T_OrderID,T_RootID) values (" & TID & ",'" & TPath & "','" & Replace(Name, "'", "''") & "'," & OrderID & "," & TRootID & ")")
                    ' The path is completed only after the id is known. With TPath "P," and new id
                    ' 12, T_Path becomes "P,12,".
                    ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ProductCategory] Set T_Path='" & TPath & ThisID & ",' Where T_ID=" & ThisID)
                    ' A top-level category becomes its own root. Child categories keep the
                    ' parent's TRootID from the insert.
                    If TID = 0 Then
                        ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ProductCategory] Set T_RootID=" & ThisID & " Where T_ID=" & ThisID)
                    End If
                End If
            End If
        Next
		Errstr = "<script>location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
	End Sub
	
	Sub Edit()
        T_ID=Split(ReplaceTitle(Request.Form("T_ID")).Replace(" ",""),",")
        For Each ID As String In T_ID
            ThisID = Strint(ID)
            ' Each posted id carries its own fields, named T_Name_<id> and T_OrderID_<id>.
            Dim Name As String=ReplaceTitle(Request.Form("T_Name_" & ThisID)).Replace("&nbsp;","")
			Dim OrderID As Integer=Strint(Request.Form("T_OrderID_" & ThisID))
            If ThisID = 0 OrElse Name = "" Then
                Errstr = "<script>alert('非法提交');history.go(-1);</script>"
			    Exit Sub
            Else
                Node = XMLDoc.DocumentElement.SelectSingleNode("productcategory[@t_id='" & ThisID & "']")
                If node Is Nothing
                    Node = Nothing
                    Errstr = "<script>alert('非法提交');history.go(-1);</script>"
			        Exit Sub                  
                Else
                    Dim PID as integer = Node.Attributes("t_pid").value
                    Node = Nothing
			        ' The duplicate check covers only siblings that share the same t_pid and
			        ' excludes the row itself, so a category can keep its current name.
			        If XMLDoc.DocumentElement.SelectSingleNode("productcategory[@t_id!='" & ThisID & "'][@t_pid='" & PID & "'][@t_name='" & Name &"']") Is Nothing Then
                        
				        ExecuteNonQuery("UpDate [" & ConfigurationManager.AppSettings("TablePrefix") & "ProductCategory] Set T_Name='" & Replace(Name, "'", "''") & "',T_OrderID=" & OrderID & " Where T_ID=" & ThisID)

			        Else
					    ' On a duplicate, rows updated earlier in the loop stay changed and the
					    ' rest are skipped.
					    Errstr = "<script>alert('分类名" & Chr(-24144) & Name & Chr(-24143) & "重复！');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>"
					    Exit Sub
			        End If
                End If
            End If
        Next
		Errstr = "<script>alert('恭喜您！修改成功!');location='" & HttpUtility.JavaScriptStringEncode(HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & "';</script>" 
	End Sub
	
End Class
