' Backs up and restores the SQL Server database named in the ConnectionString app setting through
' SQL-DMO. The constructor cuts server, uid, pwd and database out of that setting, and both
' operations reuse these fields. DbRestore first calls EndDatabaseSessions and restores only if
' that call succeeded.
Imports ObvoTor.Forum
Namespace Global.ObvoTor
Public Class BakDatabase

    '得到Web.config中的连接字符
    Private conn As String = System.Configuration.ConfigurationSettings.AppSettings("ConnectionString")

    Private server, uid, pwd, database As String
    Sub New()
        server = cut(conn, "server=", ";")
        uid = cut(conn, "uid=", ";")
        pwd = cut(conn, "pwd=", ";")
        database = cut(conn, "database=", ";")
    End Sub


    '字符串分割函数
    Function cut(ByVal str As String, ByVal bg As String, ByVal ed As String) As String
        ' Keeps everything after the first bg. For "server=.;uid=sa;pwd=x;database=forum", bg
        ' "uid=" leaves "sa;pwd=x;database=forum", and the cut at the next semicolon gives "sa".
        str = str.Substring(str.IndexOf(bg) + bg.Length)
        ' The database value runs to the end of the string, so database must be the last key, with
        ' no trailing semicolon.
        If bg = "database=" Then
            Return str
        Else
            str = str.Substring(0, str.IndexOf(";"))
            Return str
        End If
    End Function

    '数据库备份函数
    Function DbBackup(ByVal BakPath As String) As Boolean
        Dim DBack As New SQLDMO.BackupClass()
        Dim SQLS As New SQLDMO.SQLServerClass()
        Try
            '连接数据库服务器，这里还可以使用windows身份来连接，更换对应参数即可
            SQLS.LoginSecure = False
            SQLS.Connect(server, uid, pwd)
            '设置备份参数,设置为整库备份  
            DBack.Action = SQLDMO.SQLDMO_BACKUP_TYPE.SQLDMOBackup_Database
            '设置备份的数据库名称
            DBack.Database = database
            '设置备份的文件名称和路径
            DBack.Files = BakPath
            ' Initialize below overwrites the file's earlier backup sets, leaving this one as set
            ' 1 for DbRestore.
            DBack.BackupSetName = database
            '备份设置说明
            DBack.BackupSetDescription = "网站数据库备份"
            '设置是否覆盖
            DBack.Initialize = True
            '开始备份
            DBack.SQLBackup(SQLS)
            Return True
        Catch
            ' Every failure, including a failed connect, comes back only as False, and the
            ' exception is dropped.
            Return False
        Finally
            '关闭数据库
            SQLS.DisConnect()
        End Try
    End Function

    '数据库恢复函数
    Function DbRestore(ByVal BakPath As String) As String
        ' An in-use database cannot be replaced, so open sessions are ended before any restore
        ' connection is made.
        If (EndDatabaseSessions() = False) Then Return "操作失败"
        Dim DRestore As New SQLDMO.RestoreClass()
        Dim SQLS As New SQLDMO.SQLServerClass()
        Try
            '连接数据库服务器，这里还可以使用windows身份来连接，更换对应参数即可
            SQLS.LoginSecure = False
            SQLS.Connect(server, uid, pwd)
            '设置还原参数,设置为整库还原
            DRestore.Action = SQLDMO.SQLDMO_RESTORE_TYPE.SQLDMORestore_Database
            '设置还原的数据库名称
            DRestore.Database = database
            '设置还原的文件名称和路径
            DRestore.Files = BakPath
            '设置还原的备份集编号
            DRestore.FileNumber = 1
            '设置还原允许覆盖
            DRestore.ReplaceDatabase = True
            '开始还原
            DRestore.SQLRestore(SQLS)
            Return "数据库恢复成功！"
        Catch ex As Exception
            Return "恢复数据库失败"
        Finally
            '关闭数据库
            SQLS.DisConnect()
        End Try
    End Function

    Private Function EndDatabaseSessions() As Boolean
        ' Connects to master, not the target database, so this session does not hold the database
        ' open itself.
        Dim conn1 As New SqlClient.SqlConnection("server=" + server + ";uid=" + uid + ";pwd=" + pwd + ";database=master")

        Dim cmd As New SqlClient.SqlCommand("killspid", conn1)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@dbname", database)
        Try
            conn1.Open()
            cmd.ExecuteNonQuery()
            Return (True)
        Catch ex As Exception
            Return (False)
        Finally
            conn1.Close()
            conn1.Dispose()
        End Try

    End Function
End Class
End Namespace
