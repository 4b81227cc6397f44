' Counts the stored comments of one type by running a single SQL count query.
Imports System.Configuration
Imports VelroLor.Data

Public Class Comments
    Public Shared Function Count(ByVal Type As UInt32) As Integer
        ' The table name is the TablePrefix app setting followed by Comments, and Count(C_ID)
        ' skips rows whose C_ID is null.
        Return Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(C_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "Comments] Where C_Type=" & Type))
    End Function
End Class
