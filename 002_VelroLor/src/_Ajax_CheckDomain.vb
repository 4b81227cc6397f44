''' <summary>
''' Writes lowercase "true" or "false" for whether the Domain query value is free, passing the
''' ReplaceTitle-cleaned, lowercased Domain and T values to the shared CheckDomain.
''' </summary>
Public Class _Ajax_CheckDomain
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Domain As String = LCase(Comm.YTGlobal.ReplaceTitle(Request.QueryString("Domain")))
        Dim NewT As String = LCase(Comm.YTGlobal.ReplaceTitle(Request.QueryString("T")))

        Response.Write(LCase(CheckDomain(Domain, NewT).ToString))
    End Sub

    ''' <summary>
    ''' Returns True at once when T equals Dom. Otherwise, a Dom that passes isdomain is taken if it
    ''' has a positive UserDomain id or matches a city c_domain. A Dom failing isdomain returns
    ''' True.
    ''' </summary>
    Public Shared Function CheckDomain(ByVal Dom As String, Optional ByVal T As String = "") As Boolean
        If T <> "" AndAlso T = Dom Then Return True
        If Comm.YTGlobal.isdomain(Dom) = True Then
            If Comm.UserDomain.GetId(Dom) > 0 Then Return False
            If Comm.YTGlobal.LoadCacheList("city").DocumentElement.SelectSingleNode("city[@c_domain='" & Dom & "']") Is Nothing = False Then Return False
        End If
        Return True
    End Function
End Class
