Imports System.Configuration
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace Global.VelroLor.Data
    '数据库访问:每次调用各开一个连接(调用者常在读取器未关闭时执行其它命令)
    Public Module DbHelper
        ''' <summary>
        ''' Each call opens a new connection from the "VelroLor" connection string. The caller owns
        ''' it and must close it; the Using blocks and the CloseConnection reader below do that.
        ''' </summary>
        Private Function Open() As SqlConnection
            Dim Conn As New SqlConnection(ConfigurationManager.ConnectionStrings("VelroLor").ConnectionString)
            Conn.Open()
            Return Conn
        End Function

        ''' <summary>
        ''' A null Parameters array adds no parameters. Null entries inside the array are skipped,
        ''' so callers may pass Nothing in any slot.
        ''' </summary>
        Private Function CreateCommand(ByVal Conn As SqlConnection, ByVal CmdType As CommandType, ByVal Sql As String, ByVal Parameters() As DbParameter) As SqlCommand
            Dim Cmd As New SqlCommand(Sql, Conn)
            Cmd.CommandType = CmdType
            If Parameters IsNot Nothing Then
                For Each p As DbParameter In Parameters
                    If p IsNot Nothing Then Cmd.Parameters.Add(p)
                Next
            End If
            Return Cmd
        End Function

        Public Function ExecuteNonQuery(ByVal Sql As String, ByVal ParamArray Parameters() As DbParameter) As Integer
            ' ParamArray lets callers write ExecuteNonQuery(sql, p1, p2) for plain text commands.
            ' The call goes on to the CommandType overload.
            Return ExecuteNonQuery(CommandType.Text, Sql, Parameters)
        End Function

        Public Function ExecuteNonQuery(ByVal CmdType As CommandType, ByVal Sql As String, ByVal ParamArray Parameters() As DbParameter) As Integer
            Using Conn As SqlConnection = Open(), Cmd As SqlCommand = CreateCommand(Conn, CmdType, Sql, Parameters)
                Return Cmd.ExecuteNonQuery()
            End Using
        End Function

        '插入一行,并由NewID带回新行的标识值
        Public Function ExecuteNonQuery(ByRef NewID As Integer, ByVal Sql As String) As Integer
            ' The identity select runs in the same batch, so SCOPE_IDENTITY sees the insert in
            ' this scope. ExecuteScalar then returns that ID, not a row count.
            Using Conn As SqlConnection = Open(), Cmd As SqlCommand = CreateCommand(Conn, CommandType.Text, Sql & ";Select Convert(int,SCOPE_IDENTITY())", Nothing)
                NewID = Convert.ToInt32(Cmd.ExecuteScalar())
                ' The count returned here is fixed at 1 and is not read from the server.
                Return 1
            End Using
        End Function

        Public Function ExecuteScalar(ByVal CmdType As CommandType, ByVal Sql As String, ByVal ParamArray Parameters() As DbParameter) As Object
            Using Conn As SqlConnection = Open(), Cmd As SqlCommand = CreateCommand(Conn, CmdType, Sql, Parameters)
                Return Cmd.ExecuteScalar()
            End Using
        End Function

        '读取器关闭时连接随之关闭
        Public Function ExecuteReader(ByVal CmdType As CommandType, ByVal Sql As String, ByVal ParamArray Parameters() As DbParameter) As SqlDataReader
            Dim Conn As SqlConnection = Open()
            Try
                Return CreateCommand(Conn, CmdType, Sql, Parameters).ExecuteReader(CommandBehavior.CloseConnection)
            Catch
                ' If building or executing the command throws, no reader owns the connection yet.
                ' It is closed here before the exception is rethrown.
                Conn.Close()
                Throw
            End Try
        End Function

        Public Function ExecuteDataset(ByVal Sql As String) As DataSet
            Return ExecuteDataset(CommandType.Text, Sql)
        End Function

        Public Function ExecuteDataset(ByVal CmdType As CommandType, ByVal Sql As String, ByVal ParamArray Parameters() As DbParameter) As DataSet
            Dim Ds As New DataSet
            ' Fill puts every result set into Ds as Tables(0), Tables(1) and so on. Because the
            ' connection is already open, Fill leaves it open and the Using closes it.
            Using Conn As SqlConnection = Open(), Cmd As SqlCommand = CreateCommand(Conn, CmdType, Sql, Parameters)
                Using Adapter As New SqlDataAdapter(Cmd)
                    Adapter.Fill(Ds)
                End Using
            End Using
            Return Ds
        End Function
    End Module
End Namespace
