Public Class _Ajax_City
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim xmlDoc As Xml.XmlDocument = Comm.YTGlobal.LoadCacheList("city")
        Dim ptype As UInteger = Comm.YTGlobal.Strint(Request.QueryString("P"))
        Dim cID As UInteger = Comm.YTGlobal.Strint(Request.QueryString("ID"))

        Dim xNode As Xml.XmlNode
        Dim xNodeList As Xml.XmlNodeList

        Dim dostr As String
        Dim i As Integer
        Dim haschid As Boolean

        Select Case ptype
            Case 2
                dostr = ",0,"
                If cID > 0 Then
                    xNode = xmlDoc.DocumentElement.SelectSingleNode("city[@c_mark='1'][@c_id='" & cID & "']")
                    If xNode Is Nothing = False Then
                        dostr = xNode.Attributes("c_path").Value
                        xNode = Nothing
                    End If
                End If

                Dim spid() As String = Split(dostr, ",")
                For i = 1 To UBound(spid) - 1
                    xNodeList = xmlDoc.DocumentElement.SelectNodes("city[@c_mark='1'][@c_pid='" & spid(i) & "']")
                    If xNodeList.Count > 0 Then
                        Response.Write("<select>")
                        For Each xNode In xNodeList
                            Response.Write("<option value=""" & xNode.Attributes("c_id").Value & """")
                            If xNode.Attributes("c_id").Value = spid(i + 1) Then Response.Write(" selected ")
                            Response.Write(" c_domain=""" & xNode.Attributes("c_domain").Value & """ c_pdomain=""" & xNode.Attributes("c_pdomain").Value & """>" & xNode.Attributes("c_name").Value & "</option>")
                        Next
                        Response.Write("</select>")
                    End If
                    xNodeList = Nothing
                Next
                spid = Nothing

            Case 1
                Do
                    haschid = False
                    xNodeList = xmlDoc.DocumentElement.SelectNodes("city[@c_mark='1'][@c_pid='" & cID & "']")
                    cID = 0

                    If xNodeList.Count > 0 Then
                        Response.Write("<select>")
                        For Each xNode In xNodeList
                            If haschid = False Then
                                haschid = True
                                If xmlDoc.DocumentElement.SelectSingleNode("city[@c_mark='1'][@c_pid='" & xNode.Attributes("c_id").Value & "']") Is Nothing = False Then cID = CType(xNode.Attributes("c_id").Value, Integer)
                            End If
                            Response.Write("<option value=""" & xNode.Attributes("c_id").Value & """ c_domain=""" & xNode.Attributes("c_domain").Value & """ c_pdomain=""" & xNode.Attributes("c_pdomain").Value & """>" & xNode.Attributes("c_name").Value & "</option>")
                        Next
                        Response.Write("</select>")
                    End If
                    xNodeList = Nothing
                Loop Until cID = 0

            Case Else
                xNodeList = xmlDoc.DocumentElement.SelectNodes("city[@c_mark='1'][@c_pid='" & cID & "']")

                If xNodeList.Count > 0 Then
                    Response.Write("<select>")
                    For Each xNode In xNodeList
                        Response.Write("<option value=""" & xNode.Attributes("c_id").Value & """ c_domain=""" & xNode.Attributes("c_domain").Value & """ c_pdomain=""" & xNode.Attributes("c_pdomain").Value & """>" & xNode.Attributes("c_name").Value & "</option>")
                    Next
                    Response.Write("</select>")
                End If
                xNodeList = Nothing

        End Select
        xmlDoc = Nothing
    End Sub

End Class
