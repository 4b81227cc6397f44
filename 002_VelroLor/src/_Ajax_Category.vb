''' <summary>
''' Writes HTML select elements for the category tree in the cached "category" XML list, with one
''' option per node carrying t_id as value, t_money as money and t_name as text. Query value P picks
''' the mode and ID the category. P=2 rebuilds one select per level along ID's stored t_path, with
''' each level's chosen child selected. P=1 follows the first child downward from ID, one select per
''' level. Any other P writes only ID's direct children. The selects are concatenated with no
''' wrapper.
''' </summary>
Public Class _Ajax_Category
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim xmlDoc As Xml.XmlDocument = Comm.YTGlobal.LoadCacheList("category")
        Dim ptype As UInteger = Comm.YTGlobal.Strint(Request.QueryString("P"))
        Dim cID As UInteger = Comm.YTGlobal.Strint(Request.QueryString("ID"))

        Dim xmlNodeReader As Xml.XmlNodeReader = Nothing
        Dim xNode As Xml.XmlNode
        Dim xNodeList As Xml.XmlNodeList

        Dim dostr As String
        Dim i As Integer
        Dim haschid As Boolean

        Select Case ptype
            Case 2
                ' Fallback when ID is 0 or not found: this splits into "", "0", "" and yields one
                ' select of the root children (t_pid 0) with nothing selected.
                dostr = ",0,"
                If cID > 0 Then
                    xNode = xmlDoc.DocumentElement.SelectSingleNode("category[@t_id='" & cID & "']")
                    If xNode Is Nothing = False Then
                        dostr = xNode.Attributes("t_path").Value
                        xNode = Nothing
                    End If
                End If

                ' t_path is read as a comma-wrapped chain of ids from the root. For ",0,5,12," i
                ' runs 1..3, listing children of 0 with 5 selected, children of 5 with 12
                ' selected, then children of 12 with none selected. Starting at 1 skips the empty
                ' lead piece, and i+1 never passes UBound.
                Dim spid() As String = Split(dostr, ",")
                For i = 1 To UBound(spid) - 1
                    xNodeList = xmlDoc.DocumentElement.SelectNodes("category[@t_pid='" & spid(i) & "']")
                    If xNodeList.Count > 0 Then
                        Response.Write("<select>")
                        For Each xNode In xNodeList
                            Response.Write("<option value=""" & xNode.Attributes("t_id").Value & """ money=""" & xNode.Attributes("t_money").Value & """")
                            If xNode.Attributes("t_id").Value = spid(i + 1) Then Response.Write(" selected ")
                            Response.Write(">" & xNode.Attributes("t_name").Value & "</option>")
                        Next
                        Response.Write("</select>")
                    End If
                    xNodeList = Nothing
                Next
                spid = Nothing

            Case 1
                ' Each pass resets cID, so the loop only continues when the first child at this
                ' level has children of its own; cID then becomes that child's id for the next
                ' level.
                Do
                    haschid = False
                    xNodeList = xmlDoc.DocumentElement.SelectNodes("category[@t_pid='" & cID & "']")
                    cID = 0

                    If xNodeList.Count > 0 Then
                        Response.Write("<select>")
                        For Each xNode In xNodeList
                            ' haschid limits the extra child lookup to the first node of each
                            ' level.
                            If haschid = False Then
                                haschid = True
                                If xmlDoc.DocumentElement.SelectSingleNode("category[@t_pid='" & xNode.Attributes("t_id").Value & "']") Is Nothing = False Then cID = CType(xNode.Attributes("t_id").Value, Integer)
                            End If
                            Response.Write("<option value=""" & xNode.Attributes("t_id").Value & """ money=""" & xNode.Attributes("t_money").Value & """>" & xNode.Attributes("t_name").Value & "</option>")
                        Next
                        Response.Write("</select>")
                    End If
                    xNodeList = Nothing
                Loop Until cID = 0

            Case Else
                ' Any other P lists only ID's direct children; an ID without children writes
                ' nothing.
                xNodeList = xmlDoc.DocumentElement.SelectNodes("category[@t_pid='" & cID & "']")

                If xNodeList.Count > 0 Then
                    Response.Write("<select>")
                    For Each xNode In xNodeList
                        Response.Write("<option value=""" & xNode.Attributes("t_id").Value & """ money=""" & xNode.Attributes("t_money").Value & """>" & xNode.Attributes("t_name").Value & "</option>")
                    Next
                    Response.Write("</select>")
                End If
                xNodeList = Nothing

        End Select
        xmlDoc = Nothing
    End Sub

End Class
