''' <summary>
''' Returns one page of approved comments for an item as a JSON-style object with counts, pagecount
''' and a comments array. Query values ID, t, P and S pick the item, the type (any non-zero t
''' becomes 1), the page and the page size; the page is clamped after counting. Rows come from the
''' YT_Page stored procedure over the comments and user tables joined on C_UserID=U_ID, sorted by
''' C_ID descending. Only comments with C_Mark=1 from users with U_Mark=1 are counted or listed.
''' </summary>
Public Class _Ajax_CommentsJSON
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim adID As Integer = Comm.YTGlobal.Strint(Request.QueryString("ID"))
        Dim Vtype As Integer = Comm.YTGlobal.Strint(Request.QueryString("t"))
        Dim nPage As Integer = Comm.YTGlobal.Strint(Request.QueryString("P"))
        Dim pSize As Integer = Comm.YTGlobal.Strint(Request.QueryString("S"))

        If Vtype <> 0 Then Vtype = 1
        If nPage < 1 Then nPage = 1
        ' Page size falls back to 10 when S is below 1.
        If pSize < 1 Then pSize = 10

        Dim Counts As Integer = 0
        Dim pageCount As Integer = 0
        Dim dataReader As System.Data.SqlClient.SqlDataReader = Nothing
        Dim tbName As String = "[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "Comments],[" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "User]"
        Dim Joins As String
        Dim tmp As System.Text.StringBuilder
        Joins = "C_Mark=1 And C_UserID=U_ID And U_Mark=1 And C_Adid=" & adID & " And C_Type=" & Vtype
        Counts = Convert.ToInt32(Data.DbHelper.ExecuteScalar(CommandType.Text, "Select Count(c_id) From " & tbName & " Where " & Joins))

        If Counts > 0 Then
            ' Ceiling division: 25 comments at size 10 give 25\10+1 = 3 pages, and 20 give exactly
            ' 2. A requested page 5 is then lowered to the last page.
            If Counts Mod pSize = 0 Then
                pageCount = Counts \ pSize
            Else
                pageCount = Counts \ pSize + 1
            End If
            If nPage > pageCount Then nPage = pageCount
        End If

        ' With no comments, pagecount stays 0 and the array is written empty.
        Response.Write("{counts:" & Counts & ",pagecount:" & pageCount & ",comments:[")

        If Counts > 0 Then
            dataReader = Data.DbHelper.ExecuteReader(CommandType.StoredProcedure, "YT_Page", _
            New System.Data.SqlClient.SqlParameter("@Fieldstr", "C_ID,C_UserID,C_Date,C_IP,U_UserName,C_Text"), _
            New System.Data.SqlClient.SqlParameter("@tblName", tbName), _
            New System.Data.SqlClient.SqlParameter("@Where", Joins), _
            New System.Data.SqlClient.SqlParameter("@Orderby", "Order By C_ID Desc"), _
            New System.Data.SqlClient.SqlParameter("@pageSize", pSize), _
            New System.Data.SqlClient.SqlParameter("@page", nPage), _
            New System.Data.SqlClient.SqlParameter("@Counts", Counts))

            tmp = New System.Text.StringBuilder
            Do While dataReader.Read
                tmp.Append(",{""c_id"":""" & dataReader(0) & """,""c_userid"":""" & dataReader(1) & """,""c_date"":""" & dataReader(2))
                tmp.Append(""",c_ip:""" & HttpUtility.JavaScriptStringEncode(Convert.ToString(dataReader(3))) & """,u_username:""" & HttpUtility.JavaScriptStringEncode(Convert.ToString(dataReader(4))) & """,c_text:""" & HttpUtility.JavaScriptStringEncode(Convert.ToString(dataReader(5))) & """}")
            Loop
            ' Each record starts with a comma, so Mid from position 2 drops the first one. Only
            ' IP, username and text pass through JavaScriptStringEncode.
            Response.Write(Mid(tmp.ToString, 2))
            dataReader.Close()
        End If

        Response.Write("]}")
    End Sub

End Class
