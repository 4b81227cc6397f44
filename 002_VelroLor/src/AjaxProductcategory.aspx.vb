Imports System.Linq
Imports System.Web
Imports System.Xml
Imports VelroLor.Comm

Partial Class _Ajax_AjaxProductcategory
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the same cascading category selects as the company handler, but from the cached
    ''' productcategory XML list, so there is no company or type filter. P=2 follows the t_path of
    ''' category ID and marks each level's chosen child. P=1 writes ID's children and keeps
    ''' descending through the first child that has children. Other values write only ID's direct
    ''' children.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim xmlDoc As XmlDocument = YTGlobal.LoadCacheList("productcategory")
        Dim Page As UInteger = YTGlobal.Strint(Request.QueryString("P"))
        Dim ID As UInteger = YTGlobal.Strint(Request.QueryString("ID"))
        Dim xmlNode As XmlNode
        Dim xmlNodes As XmlNodeList
        Dim CurrentPath As String
        Dim xmlReader As XmlNodeReader = Nothing
        If Page = 2 Then
            CurrentPath = ",0,"
            If ID > 0 Then
                ' XPath compares attribute values as quoted strings; an unknown ID leaves the root
                ' path ',0,'.
                xmlNode = xmlDoc.DocumentElement.SelectSingleNode("productcategory[@t_id='" & ID & "']")
                If xmlNode IsNot Nothing Then
                    CurrentPath = xmlNode.Attributes("t_path").Value
                    xmlNode = Nothing
                End If
            End If
            Dim temp() As String = Split(CurrentPath, ",")
            ' The empty first and last parts of the split path are skipped, and level i lists the
            ' children of temp(i) with temp(i + 1) selected; ',0,3,' gives the children of 0 with
            ' 3 selected, then the children of 3.
            For i As Integer = 1 To UBound(temp) - 1
                xmlNodes = xmlDoc.DocumentElement.SelectNodes("productcategory[@t_pid='" & temp(i) & "']")
                If xmlNodes.Count > 0 Then
                    Response.Write("<select>")
                    For Each xmlNode In xmlNodes
                        Response.Write("<option value=""" & xmlNode.Attributes("t_id").Value & """")
                        If xmlNode.Attributes("t_id").Value = temp(i + 1) Then Response.Write(" selected ")
                        Response.Write(">" & xmlNode.Attributes("t_name").Value & "</option>")
                    Next
                    Response.Write("</select>")
                End If
                xmlNodes = Nothing
            Next
            Erase temp
        ElseIf Page = 1 Then
            Dim bHaveSon As Boolean
            Do
                bHaveSon = False
                xmlNodes = xmlDoc.DocumentElement.SelectNodes("productcategory[@t_pid='" & ID & "']")
                ' ID is reset before each level, and only the first node decides whether a deeper
                ' select follows.
                ID = 0
                If xmlNodes.Count > 0 Then
                    Response.Write("<select>")
                    For Each xmlNode In xmlNodes
                        If bHaveSon = False Then
                            bHaveSon = True
                            ' The descent continues only when this first node has at least one
                            ' child node in the cached list.
                            If xmlDoc.DocumentElement.SelectSingleNode("productcategory[@t_pid='" & xmlNode.Attributes("t_id").Value & "']") IsNot Nothing Then ID = CInt(xmlNode.Attributes("t_id").Value)
                        End If
                        Response.Write("<option value=""" & xmlNode.Attributes("t_id").Value & """>")
                        Response.Write(xmlNode.Attributes("t_name").Value & "</option>")
                    Next
                    Response.Write("</select>")
                End If
                xmlNodes = Nothing
            Loop While ID <> 0
        Else
            xmlNodes = xmlDoc.DocumentElement.SelectNodes("productcategory[@t_pid='" & ID & "']")
            If xmlNodes.Count > 0 Then
                Response.Write("<select>")
                For Each xmlNode In xmlNodes
                    Response.Write("<option value=""" & xmlNode.Attributes("t_id").Value & """>")
                    Response.Write(xmlNode.Attributes("t_name").Value & "</option>")
                Next
                Response.Write("</select>")
            End If
            xmlNodes = Nothing
        End If
        xmlDoc = Nothing
    End Sub
End Class
