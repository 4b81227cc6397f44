''' <summary>
''' Writes HTML select lists of industry categories for an Ajax caller from the cached "industry"
''' XML, where each node has i_id, parent i_pid, i_name and i_path. Query value P picks the shape.
''' P=2 rebuilds every level from the root down to category ID with the chosen options marked. P=1
''' writes the children of ID and keeps descending through each list's first entry. Any other value
''' writes only the direct children of ID. A level with no children writes nothing.
''' </summary>
Public Class _Ajax_Industry
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '载入分类
        Dim XmlDoc As Xml.XmlDocument = Comm.YTGlobal.LoadCacheList("industry")
        Dim PartInt As Integer = Comm.YTGlobal.Strint(Request.QueryString("P"))
        Dim classId As Integer = Comm.YTGlobal.Strint(Request.QueryString("ID"))
        Dim Nodes As Xml.XmlNodeList, Node As Xml.XmlNode
        If PartInt = 2 Then
            ' ",0," is used when ID is 0 or unknown, so only the root-level list is written, with
            ' nothing selected.
            Dim I As Integer, ClassPath As String = ",0,"
            If classId > 0 Then
                Node = XmlDoc.DocumentElement.SelectSingleNode("industry[@i_id='" & classId & "']")
                If Not Node Is Nothing Then ClassPath = Node.Attributes("i_path").Value : Node = Nothing
            End If
            Dim ClassPathArr() As String = Split(ClassPath, ",")
            For I = 1 To UBound(ClassPathArr) - 1
                Nodes = XmlDoc.DocumentElement.SelectNodes("industry[@i_pid='" & ClassPathArr(I) & "']")
                If Nodes.Count > 0 Then
                    Response.Write("<select>")
                    For Each Node In Nodes
                        Response.Write("<option value=""" & Node.Attributes("i_id").Value & """")
                        If Node.Attributes("i_id").Value = ClassPathArr(I + 1) Then Response.Write(" selected ")
                        Response.Write(">" & Node.Attributes("i_name").Value & "</option>")
                    Next
                    Response.Write("</select>")
                End If
                Nodes = Nothing
            Next
            ClassPathArr = Nothing
        ElseIf PartInt = 1 Then
            Dim Find As Boolean
            Do
                Find = False
                Nodes = XmlDoc.DocumentElement.SelectNodes("industry[@i_pid='" & classId & "']")
                ' Reset before the scan, so the loop stops unless the first child below is found
                ' to have children of its own.
                classId = 0
                If Nodes.Count > 0 Then
                    Response.Write("<select>")
                    For Each Node In Nodes
                        If Find = False Then
                            Find = True
                            If Not XmlDoc.DocumentElement.SelectSingleNode("industry[@i_pid='" & Node.Attributes("i_id").Value & "']") Is Nothing Then
                                classId = Node.Attributes("i_id").Value
                            End If
                        End If
                        Response.Write("<option value=""" & Node.Attributes("i_id").Value & """>" & Node.Attributes("i_name").Value & "</option>")
                    Next
                    Find = False
                    Response.Write("</select>")
                End If
                Nodes = Nothing
            Loop Until classId = 0
        Else
            Nodes = XmlDoc.DocumentElement.SelectNodes("industry[@i_pid='" & classId & "']")
            If Nodes.Count > 0 Then
                Response.Write("<select>")
                For Each Node In Nodes
                    Response.Write("<option value=""" & Node.Attributes("i_id").Value & """>" & Node.Attributes("i_name").Value & "</option>")
                Next
                Response.Write("</select>")
            End If
            Nodes = Nothing
        End If
        '结束
        XmlDoc = Nothing
    End Sub

End Class
