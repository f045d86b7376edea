Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient

Namespace Data

''' <summary>
''' 论坛数据库的访问类，连接字符串取 Web.config 的 appSettings("ConnectionString")。
''' 一个对象可以接连执行多条 SQL：每个方法各自打开并关闭连接，只有 ExecuteReader 返回的
''' 读取器带着连接（CommandBehavior.CloseConnection），关闭读取器或 Dispose() 时关闭连接。
''' 用 db("@名称", SqlDbType.类型) = 值 加的参数随下一次执行的 SQL 送出（ParametersUpdate() 执行 ParametersSQL）。
''' </summary>
Public Class SqlDatabase
    Implements IDisposable

    ''' <summary>
    ''' Read once, when each object is created.
    ''' </summary>
    Private ConnectionString As String = ConfigurationManager.AppSettings("ConnectionString")
    ''' <summary>
    ''' Readers handed out by ExecuteReader are kept here so Dispose can close any that are left
    ''' open.
    ''' </summary>
    Private Readers As New System.Collections.Generic.List(Of SqlDataReader)
    ''' <summary>
    ''' Parameters waiting for the next execute call; NewCommand moves them onto the command and
    ''' empties this list.
    ''' </summary>
    Private Params As New System.Collections.Generic.List(Of SqlParameter)

#Region "参数化的SQL语句"
    ''' <summary>
    ''' Statement run by ParametersUpdate with the pending parameters.
    ''' </summary>
    Public ParametersSQL As String
#End Region

    Private Function OpenConnection() As SqlConnection
        Dim Conn As New SqlConnection(ConnectionString)
        Conn.Open()
        Return Conn
    End Function

    ' The command carries the parameters added since the last call; they are then cleared.
    Private Function NewCommand(ByVal SQL As String, ByVal Conn As SqlConnection) As SqlCommand
        Dim Cmd As New SqlCommand(SQL, Conn)
        Cmd.Parameters.AddRange(Params.ToArray())
        ' The list is cleared before execution, so a failed execute still drops the parameters.
        Params.Clear()
        Return Cmd
    End Function

#Region "返回 SqlDataReader"
    Public Function ExecuteReader(ByVal SQL As String) As SqlDataReader
        Dim Conn As SqlConnection = OpenConnection()
        Try
            Dim Cmd As SqlCommand = NewCommand(SQL, Conn)
            ' CloseConnection ties the connection to the reader, so closing the reader closes it.
            ' If this call throws, no reader owns the connection, so the Catch closes it.
            Dim Reader As SqlDataReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Readers.Add(Reader)
            Return Reader
        Catch
            Conn.Close()
            Throw
        End Try
    End Function
#End Region

#Region "返回 DataTable"
    Public Function ExecuteTable(ByVal SQL As String) As DataTable
        Dim Table As New DataTable
        Dim Conn As SqlConnection = OpenConnection()
        Try
            ' Fill runs on the already open connection and leaves it open; Finally closes it.
            Dim Adapter As New SqlDataAdapter(NewCommand(SQL, Conn))
            Adapter.Fill(Table)
        Finally
            Conn.Close()
        End Try
        Return Table
    End Function
#End Region

#Region "返回 DataRow 数组"
    ''' <summary>查询结果的全部行，按结果的顺序；没有行时为空数组（Length = 0）。</summary>
    Public Function GetDataRow(ByVal SQL As String) As DataRow()
        Dim Table As DataTable = ExecuteTable(SQL)
        ' With Count 0 this declares Rows(-1), a zero-length array.
        Dim Rows(Table.Rows.Count - 1) As DataRow
        Table.Rows.CopyTo(Rows, 0)
        Return Rows
    End Function
#End Region

#Region "执行SQL，返回受影响的行数"
    Public Function ExecuteUpdate(ByVal SQL As String) As Integer
        Dim Conn As SqlConnection = OpenConnection()
        Try
            Return NewCommand(SQL, Conn).ExecuteNonQuery()
        Finally
            Conn.Close()
        End Try
    End Function
#End Region

#Region "返回第一行第一列"
    ''' <summary>第一行第一列的值；没有行时为 Nothing，值为 NULL 时为 DBNull。</summary>
    Public Function ExecuteScalar(ByVal SQL As String) As Object
        Dim Conn As SqlConnection = OpenConnection()
        Try
            Return NewCommand(SQL, Conn).ExecuteScalar()
        Finally
            Conn.Close()
        End Try
    End Function
#End Region

#Region "参数"
    ''' <summary>
    ''' 设值即给 ParametersSQL 加一个参数（同名的参数被换掉）；值为 Nothing 时传 NULL。
    ''' Int 类型的参数可以给字符串，会先转换成整数。
    ''' </summary>
    Default Public WriteOnly Property Item(ByVal Name As String, ByVal DbType As SqlDbType) As Object
        Set(ByVal Value As Object)
            ' Names match case-insensitively, so setting "@id" after "@ID" replaces it, and the
            ' new parameter goes to the end of the list.
            Dim Param As SqlParameter = FindParam(Name)
            If Not Param Is Nothing Then Params.Remove(Param)
            Param = New SqlParameter(Name, DbType)
            Param.Value = ConvertValue(Value, DbType)
            Params.Add(Param)
        End Set
    End Property

    Private Function FindParam(ByVal Name As String) As SqlParameter
        Dim Param As SqlParameter
        For Each Param In Params
            If String.Compare(Param.ParameterName, Name, True) = 0 Then Return Param
        Next
        Return Nothing
    End Function

    Private Shared Function ConvertValue(ByVal Value As Object, ByVal DbType As SqlDbType) As Object
        If Value Is Nothing Then Return DBNull.Value
        ' Only String to Int is converted; CInt throws for text it cannot convert.
        If DbType = SqlDbType.Int AndAlso TypeOf Value Is String Then Return CInt(Value)
        Return Value
    End Function
#End Region

#Region "执行参数化的SQL"
    ''' <summary>用已加的参数执行 ParametersSQL，返回受影响的行数；执行后参数清空，可以再加新的。</summary>
    Public Function ParametersUpdate() As Integer
        Dim Conn As SqlConnection = OpenConnection()
        Try
            Return NewCommand(ParametersSQL, Conn).ExecuteNonQuery()
        Finally
            Conn.Close()
        End Try
    End Function
#End Region

#Region "释放"
    ''' <summary>关闭还开着的读取器（连同连接），清空参数。之后仍可再用本对象。</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim Reader As SqlDataReader
        ' Close errors are swallowed, so one failing reader does not stop the others from being
        ' closed.
        For Each Reader In Readers
            Try
                If Not Reader.IsClosed Then Reader.Close()
            Catch
            End Try
        Next
        Readers.Clear()
        Params.Clear()
    End Sub
#End Region

End Class
End Namespace
