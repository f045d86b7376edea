Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' 在根命名空间 ObvoTor.Forum 里，ObvoTor.Forum 下的页面可以直接写 AlridexModule.SQLData(...)。
''' </summary>
Public Module AlridexModule

    ''' <summary>执行查询，结果放在 DataSet 的 Tables(0)。</summary>
    Public Function SQLData(ByVal SQL As String) As DataSet
        Dim Result As New DataSet
        ' Fill opens the closed connection and closes it again itself; Finally also closes it when
        ' the adapter or Fill throws.
        Dim Conn As New SqlConnection(ConfigurationManager.AppSettings("ConnectionString"))
        Try
            Dim Adapter As New SqlDataAdapter(SQL, Conn)
            ' Tables(0) exists only if the query returns a result set.
            Adapter.Fill(Result)
        Finally
            Conn.Close()
        End Try
        Return Result
    End Function

End Module
