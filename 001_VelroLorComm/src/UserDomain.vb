Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Configuration

''' <summary>
''' Maps a user's custom domain to their U_ID using a DataTable of U_ID/U_ComDomain rows. The table
''' is loaded from the user table on first use and kept in the ASP.NET cache under "UserDomain".
''' GetId reads the table and Edit changes it, and both lock on the table. Edit updates only this
''' cached copy.
''' </summary>
Public Class UserDomain
    Public Shared Function GetId(ByVal Domainstr As String) As Integer
        Dim urs() As DataRow, rs As DataTable, ss As Integer = 0
        rs = GetCache()
        If Domainstr.ToLower.StartsWith("www.") Then
            Domainstr = Domainstr.Substring(4)
        End If
        SyncLock rs
            urs = rs.Select("U_ComDomain='www." & Domainstr & "' Or U_ComDomain='" & Domainstr & "'")
            ' Returns 0 when no row matches.
            If urs.Length > 0 Then ss = urs(0)("U_ID")
        End SyncLock
        urs = Nothing
        rs = Nothing
        Return ss
    End Function

    Protected Shared Function GetCache() As DataTable
        ' The table is queried only when the cache entry is missing.
        If HttpContext.Current.Cache("UserDomain") Is Nothing Then
            HttpContext.Current.Cache("UserDomain") = VelroLor.Data.DbHelper.ExecuteDataset("Select U_ID,U_ComDomain From [" & ConfigurationManager.AppSettings("TablePrefix") & "User] Where U_ComDomain<>''").Tables(0)
        End If
        Return HttpContext.Current.Cache("UserDomain")
    End Function

    Public Shared Sub Edit(ByVal UserID As Integer, ByVal Domainstr As String)
        Dim urs() As DataRow, rs As DataTable
        rs = GetCache()
        SyncLock rs
        urs = rs.Select("U_ID=" & UserID)
        If urs.Length > 0 Then
            ' An empty domain removes the user's row, and an empty domain for an unknown user adds
            ' nothing.
            If Domainstr = "" Then
                urs(0).Delete()
            Else
                urs(0)("U_ComDomain") = Domainstr
            End If
        Else
            If Domainstr <> "" Then
                Dim row As DataRow = rs.NewRow
                row("U_ID") = UserID
                row("U_ComDomain") = Domainstr
                rs.Rows.Add(row)
                row = Nothing
            End If
        End If
        ' AcceptChanges drops deleted rows and marks added or edited rows unchanged, so later
        ' Select calls see the final state.
        rs.AcceptChanges()
        End SyncLock
        urs = Nothing
        rs = Nothing
    End Sub
End Class
