' Stands in for MS SQL Server (TDS 7.4 over SQLite) because SQL Server cannot be had here.
' Engine: runs translated statements on SQLite and writes result tokens.
Imports System.IO
Imports System.Globalization
Imports Microsoft.Data.Sqlite

Partial Public Class Session
    Dim conn As SqliteConnection
    Dim connDb As String
    Shared ReadOnly Zh As CultureInfo = GetZh()
    Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Shared Function GetZh() As CultureInfo
        Try : Return CultureInfo.GetCultureInfo("zh-CN") : Catch : Return CultureInfo.InvariantCulture : End Try
    End Function

    Public Shared Function DbPath(name As String) As String
        CheckDbName(name)
        Dim p = Path.Combine(DataDir, name & ".db")
        If Not File.Exists(p) Then
            For Each f In Directory.GetFiles(DataDir, "*.db")
                If Path.GetFileNameWithoutExtension(f).Equals(name, StringComparison.OrdinalIgnoreCase) Then Return f
            Next
        End If
        Return p
    End Function

    Public Shared Function OpenDb(name As String) As SqliteConnection
        Dim c As New SqliteConnection("Data Source=" & DbPath(name) & ";Pooling=False;Default Timeout=30")
        c.Open()
        c.CreateFunction(Of Object, Object)("tsqldate", AddressOf TsqlDate, True)
        Using cmd = c.CreateCommand()
            cmd.CommandText = "PRAGMA busy_timeout=10000; PRAGMA journal_mode=WAL;"
            cmd.ExecuteNonQuery()
        End Using
        Return c
    End Function

    ' Any DateTime-parseable text -> 'yyyy-MM-dd HH:mm:ss'; other values unchanged.
    Shared Function TsqlDate(x As Object) As Object
        If TypeOf x Is String Then
            Dim d As DateTime
            If ParseDate(CStr(x), d) Then Return FormatDate(d)
        End If
        Return x
    End Function

    Shared Function ParseDate(s As String, ByRef d As DateTime) As Boolean
        Return DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) OrElse
               DateTime.TryParse(s, Zh, DateTimeStyles.AllowWhiteSpaces, d)
    End Function

    Function GetConn() As SqliteConnection
        If conn Is Nothing OrElse connDb <> Db Then
            CloseDb()
            conn = OpenDb(Db) : connDb = Db
        End If
        Return conn
    End Function

    Public Sub CloseDb()
        If conn IsNot Nothing Then conn.Dispose() : conn = Nothing
    End Sub

    ' Runs a batch (or the statement of sp_executesql); writes results. Returns False after an error.
    Public Function Execute(sql As String, ps As List(Of KeyValuePair(Of String, Object)), inProc As Boolean) As Boolean
        Dim tok As Byte = If(inProc, &HFF, &HFD)
        Dim stmts As List(Of Stmt)
        Try
            stmts = Translator.Translate(If(sql, "").Replace(ChrW(0), " "c))
        Catch ex As Exception
            SendError(ex.Message) : If Not inProc Then Done(&HFD, 2, 0, 0)
            Return False
        End Try
        For k = 0 To stmts.Count - 1
            Dim more = If(inProc OrElse k < stmts.Count - 1, 1, 0)
            Try
                RunStmt(stmts(k), ps, tok, more)
            Catch ex As Exception
                ' Any statement error stops the whole batch and skips the statements after it. In
                ' SQL Server, many statement-level errors end only that statement and the batch
                ' goes on.
                SendError(ex.Message) : If Not inProc Then Done(&HFD, 2, 0, 0)
                Return False
            End Try
        Next
        If stmts.Count = 0 AndAlso Not inProc Then Done(&HFD, 0, 0, 0)
        Return True
    End Function

    Sub RunStmt(st As Stmt, ps As List(Of KeyValuePair(Of String, Object)), tok As Byte, more As Integer)
        Select Case st.Kind
            Case "backup" : Backup(st.DbName, st.DiskPath)
            Case "restore" : Restore(st.DbName, st.DiskPath)
            Case "sql"
                Dim sets As New List(Of ResultSet), affected = -1
                Using cmd = GetConn().CreateCommand()
                    cmd.CommandText = st.Sql
                    If ps IsNot Nothing Then
                        Dim low = st.Sql.ToLowerInvariant()
                        For Each p In ps
                            Dim nm = If(p.Key.StartsWith("@"), p.Key, "@" & p.Key).ToLowerInvariant()
                            If low.Contains(nm) Then cmd.Parameters.AddWithValue(nm, If(p.Value, DBNull.Value))
                        Next
                    End If
                    Using rd = cmd.ExecuteReader()
                        Do
                            If rd.FieldCount > 0 Then sets.Add(ReadSet(rd))
                        Loop While rd.NextResult()
                        affected = rd.RecordsAffected
                    End Using
                End Using
                For k = 0 To sets.Count - 1
                    WriteSet(sets(k), tok, If(k < sets.Count - 1, 1, more))
                Next
                If sets.Count > 0 Then Return
                Dim cmdCode = Array.IndexOf({"", "INSERT", "DELETE", "UPDATE"}, st.Head)
                If cmdCode > 0 Then
                    Done(tok, more Or &H10, &HC2 + cmdCode, Math.Max(affected, 0)) : Return
                End If
        End Select
        Done(tok, more, 0, 0)
    End Sub

    Class ResultSet
        Public Names As String(), Decls As String(), Rows As New List(Of Object())
    End Class

    Shared Function ReadSet(rd As SqliteDataReader) As ResultSet
        Dim n = rd.FieldCount, rs As New ResultSet With {.Names = New String(n - 1) {}, .Decls = New String(n - 1) {}}
        For i = 0 To n - 1
            rs.Names(i) = rd.GetName(i)
            Try : rs.Decls(i) = rd.GetDataTypeName(i).ToLowerInvariant() : Catch : rs.Decls(i) = "" : End Try
        Next
        While rd.Read()
            Dim v(n - 1) As Object
            rd.GetValues(v)
            rs.Rows.Add(v)
        End While
        Return rs
    End Function

    ' Column kinds: 1 INTN4, 2 INTN8, 3 FLTN8, 4 NVARCHAR(4000), 5 NVARCHAR(MAX), 6 DATETIMN.
    ' The schema's columns are int, nvarchar, ntext and datetime; SQLite may still hold a value of another
    ' kind in an int column (a big integer or a real number given as text), which goes out as INTN8 or FLTN8.
    Sub WriteSet(rs As ResultSet, tok As Byte, more As Integer)
        ' Column types come from the values in this result, not from the table definition. An
        ' ntext column goes out as nvarchar(4000) or nvarchar(max) depending on its longest value,
        ' and the same column can come back with different types in different queries. SQL Server
        ' sends a column's declared type, ntext included.
        Dim n = rs.Names.Length, kinds(n - 1) As Integer
        For c = 0 To n - 1
            Dim big = False, hasReal = False, hasText = False, allDate = True, maxLen = 0, any = False
            Dim d = rs.Decls(c)
            Dim dateDecl = d.Contains("date")
            For Each row In rs.Rows
                Dim v = row(c)
                If TypeOf v Is DBNull Then Continue For
                any = True
                If TypeOf v Is Long Then
                    allDate = False
                    If CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue Then big = True
                ElseIf TypeOf v Is Double Then
                    hasReal = True : allDate = False
                Else
                    Dim s = CStr(v), dt As DateTime
                    hasText = True : maxLen = Math.Max(maxLen, s.Length)
                    If dateDecl AndAlso allDate AndAlso ParseDate(s, dt) Then row(c) = dt Else allDate = False
                End If
            Next
            Dim k As Integer
            If Not any Then
                k = If(dateDecl, 6, If(d.Contains("int"), 1, 4))
            ElseIf dateDecl AndAlso allDate Then
                k = 6
            ElseIf hasText Then
                k = If(maxLen > 4000, 5, 4)
            ElseIf hasReal Then
                k = 3
            Else
                k = If(big, 2, 1)
            End If
            ' a date column with unparseable text: give back the text of the parsed ones as stored
            If k <> 6 Then
                For Each row In rs.Rows
                    If TypeOf row(c) Is DateTime Then row(c) = FormatDate(CDate(row(c)))
                Next
            End If
            kinds(c) = k
        Next
        ' COLMETADATA
        w.Write(CByte(&H81)) : w.Write(CUShort(n))
        For c = 0 To n - 1
            w.Write(0UI) : w.Write(CUShort(1))
            Select Case kinds(c)
                Case 1 : w.Write(New Byte() {&H26, 4})
                Case 2 : w.Write(New Byte() {&H26, 8})
                Case 3 : w.Write(New Byte() {&H6D, 8})
                Case 4 : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Collation)
                Case 5 : w.Write(CByte(&HE7)) : w.Write(CUShort(&HFFFF)) : w.Write(Collation)
                Case 6 : w.Write(New Byte() {&H6F, 8})
            End Select
            BVar(If(rs.Names(c), ""))
        Next
        ' ROWs
        For Each row In rs.Rows
            w.Write(CByte(&HD1))
            For c = 0 To n - 1
                WriteValue(kinds(c), row(c))
            Next
        Next
        Done(tok, more Or &H10, &HC1, rs.Rows.Count)
    End Sub

    Sub WriteValue(k As Integer, v As Object)
        Dim isNull = TypeOf v Is DBNull
        Select Case k
            Case 1, 2, 3, 6
                If isNull Then w.Write(CByte(0)) : Return
                Select Case k
                    Case 1 : w.Write(CByte(4)) : w.Write(CInt(v))
                    Case 2 : w.Write(CByte(8)) : w.Write(CLng(v))
                    Case 3 : w.Write(CByte(8)) : w.Write(Convert.ToDouble(v, CultureInfo.InvariantCulture))
                    Case 6
                        Dim d = CDate(v)
                        Dim days = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                        Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                        If ticks >= 300L * 86400 Then days += 1 : ticks = 0
                        w.Write(CByte(8)) : w.Write(days) : w.Write(CUInt(ticks))
                End Select
            Case 4
                If isNull Then w.Write(CUShort(&HFFFF)) : Return
                Dim b = ToBytes(v)
                w.Write(CUShort(b.Length)) : w.Write(b)
            Case 5
                If isNull Then w.Write(UInteger.MaxValue) : w.Write(UInteger.MaxValue) : Return
                Dim b = ToBytes(v)
                w.Write(CULng(b.Length))
                If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                w.Write(0)
        End Select
    End Sub

    Shared Function ToBytes(v As Object) As Byte()
        Dim s As String
        If TypeOf v Is Double Then
            s = CDbl(v).ToString("R", CultureInfo.InvariantCulture)
        Else
            s = Convert.ToString(v, CultureInfo.InvariantCulture)
        End If
        Return Text.Encoding.Unicode.GetBytes(s)
    End Function

    ' ---- maintenance ----
    Shared Function HostPath(p As String) As String
        Return Path.GetFullPath(p.Replace("\"c, "/"c))
    End Function

    Sub Vacuum(dbName As String)
        If Not File.Exists(DbPath(dbName)) Then Throw New Exception("Database '" & dbName & "' does not exist. Make sure that the name is entered correctly.")
        Using c = OpenDb(dbName), cmd = c.CreateCommand()
            cmd.CommandText = "VACUUM" : cmd.ExecuteNonQuery()
        End Using
    End Sub

    Sub Backup(dbName As String, target As String)
        Dim p = HostPath(target)
        If Not Directory.Exists(Path.GetDirectoryName(p)) Then
            Throw New Exception("Cannot open backup device '" & target & "'. Operating system error 3(The system cannot find the path specified.).")
        End If
        If Not File.Exists(DbPath(dbName)) Then Throw New Exception("Database '" & dbName & "' does not exist. Make sure that the name is entered correctly.")
        ' Any existing file is deleted, so each backup replaces the file whether or not the
        ' statement had WITH INIT. SQL Server without INIT appends a new backup set to an existing
        ' file.
        If File.Exists(p) Then File.Delete(p)
        Using c = OpenDb(dbName), cmd = c.CreateCommand()
            cmd.CommandText = "VACUUM INTO $p"
            cmd.Parameters.AddWithValue("$p", p)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Sub Restore(dbName As String, source As String)
        Dim p = HostPath(source)
        If Not File.Exists(p) Then
            Throw New Exception("Cannot open backup device '" & source & "'. Operating system error 2(The system cannot find the file specified.).")
        End If
        Using src As New SqliteConnection("Data Source=" & p & ";Pooling=False;Mode=ReadOnly")
            src.Open()
            Using dst = OpenDb(dbName)
                ' The FILE number and REPLACE are not passed to this method, and other sessions
                ' still using the database are not refused. SQL Server picks backup set n of the
                ' file with FILE = n and fails a restore while the database is in use.
                src.BackupDatabase(dst)
            End Using
        End Using
        If connDb IsNot Nothing AndAlso connDb.Equals(dbName, StringComparison.OrdinalIgnoreCase) Then CloseDb()
    End Sub
End Class
