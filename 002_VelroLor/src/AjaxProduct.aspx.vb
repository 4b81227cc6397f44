Imports System.Data
Imports System.Data.SqlClient
Imports VelroLor.Comm
Imports VelroLor.Data

Public Partial Class _Ajax_AjaxComCategory
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Writes the categories of company UID and type T as HTML select elements, with P choosing the
    ''' mode. Mode 2 rebuilds the chain of selects along the path of category ID. Mode 1 writes ID's
    ''' children and then descends through each level's first child while it has children. Any other
    ''' value writes only ID's direct children, and UIDs below 2 get an empty response.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim CateType As UInteger = YTGlobal.Strint(Request.QueryString("T")) '类型
        Dim Page As UInteger = YTGlobal.Strint(Request.QueryString("P"))
        Dim MID As UInteger = YTGlobal.Strint(Request.QueryString("ID"))
        Dim UID As UInteger = YTGlobal.Strint(Request.QueryString("UID"))
        If UID < 2 Then Exit Sub
        Dim dt As DataTable
        Dim CurrentPath As String
        Dim dtr() As DataRow
        Dim nStr() As String
        ' All matching categories are loaded once and then filtered in memory with
        ' DataTable.Select.
        dt = DbHelper.ExecuteDataset("Select T_ID,T_Name,T_PID,T_OrderID,T_Path From [" & System.Configuration.ConfigurationManager.AppSettings("TablePrefix") & "ComCategory] Where T_ComID=" & UID & " And T_Type=" & CateType & " Order By T_OrderID").Tables(0)
        If Page = 2 Then
            CurrentPath = ",0,"
            If MID > 0 Then
                dtr = dt.Select("t_id=" & MID)
                ' An ID that is not found keeps the root path ',0,'.
                If dtr.Length > 0 Then CurrentPath = dtr(0).Item("t_path")
                dtr = Nothing
            End If
            nStr = Split(CurrentPath, ",")
            ' For path ',0,3,7,' i runs 1 to 3, writing the children of 0 with 3 selected, the
            ' children of 3 with 7 selected, then any children of 7 with none selected, since the
            ' last part is empty.
            For i As Integer = 1 To UBound(nStr) - 1
                dtr = dt.Select("t_pid=" & nStr(i))
                If dtr.Length > 0 Then
                    Response.Write("<select>")
                    For Each Row As DataRow In dtr
                        Response.Write("<option value=""" & Row.Item("t_id") & """")
                        If Row.Item("t_id").ToString = nStr(i + 1) Then Response.Write(" selected ")
                        Response.Write(">" & Row.Item("t_name") & "</option>")
                    Next
                    Response.Write("</select>")
                End If
                dtr = Nothing
            Next
            nStr = Nothing
        ElseIf Page = 1 Then
            Dim bHaveSon As Boolean
            Do
                bHaveSon = False
                dtr = dt.Select("t_pid=" & MID)
                ' MID is cleared before scanning, so the loop ends unless the first row of this
                ' level has children of its own.
                MID = 0
                If dtr.Length > 0 Then
                    Response.Write("<select>")
                    For Each Row As DataRow In dtr
                        If Not bHaveSon Then
                            bHaveSon = True
                            If dt.Select("t_pid=" & Row.Item("t_id")).Length > 0 Then MID = CUInt(Row.Item("t_id"))
                        End If
                        Response.Write("<option value=""" & Row.Item("t_id") & """>")
                        Response.Write(Row.Item("t_name") & "</option>")
                    Next
                    Response.Write("</select>")
                End If
                dtr = Nothing
            Loop While MID <> 0
        Else
            dtr = dt.Select("t_pid=" & MID)
            If dtr.Length > 0 Then
                Response.Write("<select>")
                For Each Row As DataRow In dtr
                    Response.Write("<option value=""" & Row.Item("t_id") & """>")
                    Response.Write(Row.Item("t_name") & "</option>")
                Next
                Response.Write("</select>")
            End If
            dtr = Nothing
        End If
        dt.Dispose()
        dt = Nothing
  
    End Sub

End Class
