''' <summary>
''' Writes select lists of label categories from the cached "labelcategory" XML, whose nodes carry
''' t_id, parent t_pid, t_name and t_path. With P=2 it writes one list per level from the root down
''' to category ID, marking the option on the path. Any other P writes just the direct children of
''' ID, and a level with no children writes nothing.
''' </summary>
Public Class _Ajax_LabelCategory
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '载入分类
        Dim XmlDoc As Xml.XmlDocument = Comm.YTGlobal.LoadCacheList("labelcategory")
        Dim PartInt As Integer = Comm.YTGlobal.Strint(Request.QueryString("P"))
        Dim classId As Integer = Comm.YTGlobal.Strint(Request.QueryString("ID"))
        Dim Nodes As Xml.XmlNodeList, Node As Xml.XmlNode
        If PartInt = 2 Then
            Dim I As Integer, ClassPath As String = ",0,"
            If classId > 0 Then
                Node = XmlDoc.DocumentElement.SelectSingleNode("labelcategory[@t_id='" & classId & "']")
                If Not Node Is Nothing Then ClassPath = Node.Attributes("t_path").Value : Node = Nothing
            End If
            Dim ClassPathArr() As String = Split(ClassPath, ",")
            For I = 1 To UBound(ClassPathArr) - 1
                Nodes = XmlDoc.DocumentElement.SelectNodes("labelcategory[@t_pid='" & ClassPathArr(I) & "']")
                If Nodes.Count > 0 Then
                    Response.Write("<select>")
                    For Each Node In Nodes
                        Response.Write("<option value=""" & Node.Attributes("t_id").Value & """")
                        If Node.Attributes("t_id").Value = ClassPathArr(I + 1) Then Response.Write(" selected ")
                        Response.Write(">" & Node.Attributes("t_name").Value & "</option>")
                    Next
                    Response.Write("</select>")
                End If
                Nodes = Nothing
            Next
            ClassPathArr = Nothing
        Else
            Nodes = XmlDoc.DocumentElement.SelectNodes("labelcategory[@t_pid='" & classId & "']")
            If Nodes.Count > 0 Then
                Response.Write("<select>")
                For Each Node In Nodes
                    Response.Write("<option value=""" & Node.Attributes("t_id").Value & """>" & Node.Attributes("t_name").Value & "</option>")
                Next
                Response.Write("</select>")
            End If
            Nodes = Nothing
        End If
        '结束
        XmlDoc = Nothing
    End Sub

End Class
