''' <summary>
''' Answers Ajax requests for website-category select lists from the cached category XML, whose
''' webcategory nodes carry t_id, parent t_pid, t_name and t_path. P=2 writes one list per level of
''' category ID's path with the path member selected. P=1 writes ID's children and keeps going
''' through the first child while that child has children of its own. Other P values write only ID's
''' direct children, and a parent without children yields no list.
''' </summary>
Public Class _Ajax_WebCategory
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '载入分类
        Dim XmlDoc As Xml.XmlDocument = Comm.YTGlobal.LoadCacheList("WebCategory")
        Dim PartInt As Integer = Comm.YTGlobal.Strint(Request.QueryString("P"))
        Dim ClassId As Integer = Comm.YTGlobal.Strint(Request.QueryString("ID"))
        Dim Nodes As Xml.XmlNodeList, Node As Xml.XmlNode
        If PartInt = 2 Then
            ' Root-only path used when ID is 0 or matches no node.
            Dim I As Integer, ClassPath As String = ",0,"
            If ClassId > 0 Then
                Node = XmlDoc.DocumentElement.SelectSingleNode("webcategory[@t_id='" & ClassId & "']")
                If Not Node Is Nothing Then ClassPath = Node.Attributes("t_path").Value : Node = Nothing
            End If
            Dim ClassPathArr() As String = Split(ClassPath, ",")
            ' Skipping the empty parts at both ends of the split, each inner entry is the parent
            ' of one list, and the entry after it is the option to select. A path of ",0,2,"
            ' writes the root list with 2 selected, then 2's children with none selected.
            For I = 1 To UBound(ClassPathArr) - 1
                Nodes = XmlDoc.DocumentElement.SelectNodes("webcategory[@t_pid='" & ClassPathArr(I) & "']")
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
        ElseIf PartInt = 1 Then
            Dim Find As Boolean
            Do
                Find = False
                Nodes = XmlDoc.DocumentElement.SelectNodes("webcategory[@t_pid='" & ClassId & "']")
                ' Cleared before each pass and set again only when the first listed child has
                ' children, so a leaf as first child ends the loop.
                ClassId = 0
                If Nodes.Count > 0 Then
                    Response.Write("<select>")
                    For Each Node In Nodes
                        If Find = False Then
                            Find = True
                            If Not XmlDoc.DocumentElement.SelectSingleNode("webcategory[@t_pid='" & Node.Attributes("t_id").Value & "']") Is Nothing Then
                                ClassId = Node.Attributes("t_id").Value
                            End If
                        End If
                        Response.Write("<option value=""" & Node.Attributes("t_id").Value & """ >" & Node.Attributes("t_name").Value & "</option>")
                    Next
                    Response.Write("</select>")
                End If
                Nodes = Nothing
            Loop Until ClassId = 0
        Else
            Nodes = XmlDoc.DocumentElement.SelectNodes("webcategory[@t_pid='" & ClassId & "']")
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
