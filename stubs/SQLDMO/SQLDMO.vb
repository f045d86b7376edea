' Stand-in for SQLDMO (SQL Server Distributed Management Objects, a Windows-only COM library used
' through its interop assembly), which cannot be had here. It holds only what
' src/ObvoTor/BakDatabase.vb uses: backup and restore are sent as T-SQL over System.Data.SqlClient.
' Errors from the server propagate as exceptions.
Imports System.Data.SqlClient

Namespace SQLDMO

    Public Enum SQLDMO_BACKUP_TYPE
        SQLDMOBackup_Database = 0
    End Enum

    Public Enum SQLDMO_RESTORE_TYPE
        SQLDMORestore_Database = 0
    End Enum

    Public Class SQLServerClass
        Public Property LoginSecure As Boolean
        Friend Connection As SqlConnection

        ''' <summary>Opens a connection to database master on the server.</summary>
        Public Sub Connect(ByVal ServerName As Object, ByVal Login As Object, ByVal Password As Object)
            DisConnect()
            Dim b As New SqlConnectionStringBuilder()
            b.DataSource = CStr(ServerName)
            b.InitialCatalog = "master"
            If LoginSecure Then
                b.IntegratedSecurity = True
            Else
                b.UserID = CStr(Login)
                b.Password = CStr(Password)
            End If
            Connection = New SqlConnection(b.ConnectionString)
            Connection.Open()
        End Sub

        Public Sub DisConnect()
            If Connection IsNot Nothing Then
                Connection.Dispose()
                Connection = Nothing
            End If
        End Sub

        Friend Sub Execute(ByVal sql As String)
            If Connection Is Nothing Then Throw New InvalidOperationException("SQLDMO: not connected")
            Using cmd As New SqlCommand(sql, Connection)
                cmd.CommandTimeout = 0
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Friend Shared Function Name(ByVal s As String) As String
            Return "[" & s.Replace("]", "]]") & "]"
        End Function

        Friend Shared Function Literal(ByVal s As String) As String
            Return "N'" & s.Replace("'", "''") & "'"
        End Function
    End Class

    Public Class BackupClass
        Public Property Action As SQLDMO_BACKUP_TYPE
        Public Property Database As String
        Public Property Files As String
        Public Property BackupSetName As String
        Public Property BackupSetDescription As String
        Public Property Initialize As Boolean

        ''' <summary>
        ''' Action, BackupSetName and BackupSetDescription are not used here, so this always makes a
        ''' full database backup with no set name or description. SQL-DMO uses Action to choose a
        ''' database, file or log backup and writes the name and description into the backup set.
        ''' </summary>
        Public Sub SQLBackup(ByVal SQLServer As SQLServerClass)
            Dim sql As String = "BACKUP DATABASE " & SQLServerClass.Name(Database) &
                " TO DISK = " & SQLServerClass.Literal(Files)
            If Initialize Then sql &= " WITH INIT"
            SQLServer.Execute(sql)
        End Sub
    End Class

    Public Class RestoreClass
        Public Property Action As SQLDMO_RESTORE_TYPE
        Public Property Database As String
        Public Property Files As String
        Public Property FileNumber As Integer
        Public Property ReplaceDatabase As Boolean

        Public Sub SQLRestore(ByVal SQLServer As SQLServerClass)
            Dim sql As String = "RESTORE DATABASE " & SQLServerClass.Name(Database) &
                " FROM DISK = " & SQLServerClass.Literal(Files) &
                " WITH FILE = " & FileNumber.ToString()
            If ReplaceDatabase Then sql &= ", REPLACE"
            SQLServer.Execute(sql)
        End Sub
    End Class

End Namespace
