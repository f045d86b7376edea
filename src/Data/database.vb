Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient

Namespace Components

''' <summary>
''' 执行存储过程（Admin_Database 压缩数据库用），连接字符串取 appSettings("ConnectionString")。
''' </summary>
Public Class database

#Region "生成输入参数"
    ''' <summary>长度为 Size 的输入参数。</summary>
    Public Function MakeInParam(ByVal ParamName As String, ByVal DbType As SqlDbType, ByVal Size As Integer, ByVal Value As Object) As SqlParameter
        ' Size is the length limit for variable-length types such as NVarChar; for fixed-size
        ' types such as Int it has no effect.
        Dim Param As New SqlParameter(ParamName, DbType, Size)
        Param.Value = Value
        Return Param
    End Function
#End Region

#Region "执行存储过程"
    ''' <summary>执行存储过程 ProcName，返回受影响的行数。</summary>
    Public Function RunProc(ByVal ProcName As String, ByVal Prams() As SqlParameter) As Integer
        ' Each call opens its own connection from appSettings("ConnectionString"). Finally closes
        ' it even when Open or the procedure throws, and the exception still reaches the caller.
        Dim Conn As New SqlConnection(ConfigurationManager.AppSettings("ConnectionString"))
        Try
            Conn.Open()
            Dim Cmd As New SqlCommand(ProcName, Conn)
            Cmd.CommandType = CommandType.StoredProcedure
            ' 存储过程可能要运行很久（如压缩数据库），不限时。
            Cmd.CommandTimeout = 0
            Cmd.Parameters.AddRange(Prams)
            ' The count is -1 when the procedure runs with SET NOCOUNT ON.
            Return Cmd.ExecuteNonQuery()
        Finally
            Conn.Close()
        End Try
    End Function
#End Region

End Class
End Namespace
