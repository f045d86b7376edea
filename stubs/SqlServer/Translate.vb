' Stands in for MS SQL Server (TDS 7.4 over SQLite) because SQL Server cannot be had here.
' T-SQL -> SQLite: a small tokenizer, a parenthesis tree, statement splitting and rewriting.
Imports System.Text

Public Class Tk
    Public K As Char ' w word, n quoted name, s string, d number, o operator, " " space, g group
    Public T As String
    Public Kids As List(Of Tk)
    Public Sub New(k As Char, t As String)
        Me.K = k : Me.T = t
    End Sub
    Public Function U() As String
        Return If(T, "").ToUpperInvariant()
    End Function
    Public Function IsW(ParamArray ws As String()) As Boolean
        Return K = "w"c AndAlso ws.Contains(U())
    End Function
End Class

Public Class Stmt
    Public Kind As String = "sql" ' sql, nocount, noop, use, backup, restore
    Public Sql, Head, Arg1, Arg2 As String
    Public Flag As Boolean
End Class

Public Module Translator
    ReadOnly Funcs As New HashSet(Of String)({"GETDATE", "GETUTCDATE", "ISNULL", "LEN", "DATALENGTH", "SCOPE_IDENTITY", "SUBSTRING",
        "LEFT", "RIGHT", "CHARINDEX", "YEAR", "MONTH", "DAY", "DATEPART", "DATEDIFF", "DATEADD", "CAST", "CONVERT"})
    ReadOnly Hints As New HashSet(Of String)({"NOLOCK", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "READPAST", "TABLOCK", "TABLOCKX", "PAGLOCK", "READUNCOMMITTED", "READCOMMITTED", "NOWAIT", "XLOCK"})
    ReadOnly TextTypes As New HashSet(Of String)({"NVARCHAR", "VARCHAR", "NCHAR", "CHAR", "NTEXT", "TEXT", "SYSNAME"})

    Public Function Tokenize(s As String) As List(Of Tk)
        Dim r As New List(Of Tk), i = 0, n = s.Length
        While i < n
            Dim c = s(i), st = i
            Dim nx = If(i + 1 < n, s(i + 1), ChrW(0))
            If Char.IsWhiteSpace(c) Then
                While i < n AndAlso Char.IsWhiteSpace(s(i)) : i += 1 : End While
                r.Add(New Tk(" "c, s.Substring(st, i - st)))
            ElseIf c = "-"c AndAlso nx = "-"c Then
                While i < n AndAlso s(i) <> vbLf : i += 1 : End While
                r.Add(New Tk(" "c, " "))
            ElseIf c = "/"c AndAlso nx = "*"c Then
                Dim e = s.IndexOf("*/", i + 2)
                i = If(e < 0, n, e + 2)
                r.Add(New Tk(" "c, " "))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                If c <> "'"c Then i += 1 : st = i
                i += 1
                Do
                    If i >= n Then Throw New Exception("Unclosed quotation mark after the character string '" & s.Substring(st + 1) & "'.")
                    If s(i) = "'"c Then
                        If i + 1 < n AndAlso s(i + 1) = "'"c Then i += 2 Else i += 1 : Exit Do
                    Else
                        i += 1
                    End If
                Loop
                r.Add(New Tk("s"c, s.Substring(st, i - st)))
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c), sb As New StringBuilder()
                i += 1
                Do
                    If i >= n Then Throw New Exception("Unclosed quoted identifier near '" & s.Substring(st) & "'.")
                    If s(i) = close Then
                        If i + 1 < n AndAlso s(i + 1) = close Then sb.Append(close) : i += 2 Else i += 1 : Exit Do
                    Else
                        sb.Append(s(i)) : i += 1
                    End If
                Loop
                r.Add(New Tk("n"c, """" & sb.ToString().Replace("""", """""") & """"))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                While i < n AndAlso (Char.IsLetterOrDigit(s(i)) OrElse "_@#$".Contains(s(i))) : i += 1 : End While
                r.Add(New Tk("w"c, s.Substring(st, i - st)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx)) Then
                While i < n AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "."c OrElse
                      ((s(i) = "+"c OrElse s(i) = "-"c) AndAlso (s(i - 1) = "e"c OrElse s(i - 1) = "E"c) AndAlso Not s.Substring(st, 2).ToLower().StartsWith("0x")))
                    i += 1
                End While
                r.Add(New Tk("d"c, s.Substring(st, i - st)))
            Else
                Dim two = If(i + 1 < n, s.Substring(i, 2), "")
                If {"<=", ">=", "<>", "!=", "!<", "!>", "||"}.Contains(two) Then i += 2 Else i += 1
                r.Add(New Tk("o"c, s.Substring(st, i - st)))
            End If
        End While
        Return r
    End Function

    ' Builds groups for parentheses.
    Function Tree(toks As List(Of Tk), ByRef i As Integer, depth As Integer) As List(Of Tk)
        Dim l As New List(Of Tk)
        While i < toks.Count
            Dim t = toks(i)
            i += 1
            If t.K = "o"c AndAlso t.T = "(" Then
                Dim g As New Tk("g"c, "")
                g.Kids = Tree(toks, i, depth + 1)
                l.Add(g)
            ElseIf t.K = "o"c AndAlso t.T = ")" Then
                If depth = 0 Then Throw New Exception("Incorrect syntax near ')'.")
                Return l
            Else
                l.Add(t)
            End If
        End While
        If depth > 0 Then Throw New Exception("Incorrect syntax near '('. A closing parenthesis is missing.")
        Return l
    End Function

    Function Sig(l As List(Of Tk), i As Integer) As Integer
        While i < l.Count AndAlso l(i).K = " "c : i += 1 : End While
        Return i
    End Function
    Function PrevSig(l As List(Of Tk), i As Integer) As Tk
        i -= 1
        While i >= 0 AndAlso l(i).K = " "c : i -= 1 : End While
        Return If(i >= 0, l(i), Nothing)
    End Function
    Function Sigs(l As List(Of Tk)) As List(Of Tk)
        Return l.Where(Function(t) t.K <> " "c).ToList()
    End Function
    Function Unquote(t As Tk) As String
        If t Is Nothing Then Return ""
        If t.K = "n"c Then Return t.T.Substring(1, t.T.Length - 2).Replace("""""", """")
        If t.K = "s"c Then Return t.T.Substring(1, t.T.Length - 2).Replace("''", "'")
        Return t.T
    End Function

    ReadOnly StartWords As New HashSet(Of String)({"INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER", "TRUNCATE", "BACKUP", "RESTORE",
        "USE", "DECLARE", "EXEC", "EXECUTE", "BEGIN", "COMMIT", "ROLLBACK", "PRINT"})

    ' Splits a batch into statements: on ';' at top level, and where a new statement keyword begins after a complete one.
    Function SplitStmts(top As List(Of Tk)) As List(Of List(Of Tk))
        Dim res As New List(Of List(Of Tk)), cur As New List(Of Tk)
        Dim head = "", head2 = "", sawValues = False, sawSet = False
        Dim flush = Sub()
                        If cur.Any(Function(x) x.K <> " "c) Then res.Add(cur)
                        cur = New List(Of Tk) : head = "" : head2 = "" : sawValues = False : sawSet = False
                    End Sub
        For Each t In top
            If t.K = "o"c AndAlso t.T = ";" Then flush() : Continue For
            If t.K = "w"c Then
                Dim u = t.U()
                If head = "" Then
                    head = u
                Else
                    Dim special = head = "CREATE" AndAlso {"VIEW", "TRIGGER", "PROC", "PROCEDURE", "FUNCTION"}.Contains(head2)
                    Dim split = False
                    If Not special Then
                        If StartWords.Contains(u) Then
                            split = True
                        ElseIf u = "SET" Then
                            split = Not (head = "UPDATE" AndAlso Not sawSet)
                        ElseIf u = "SELECT" Then
                            split = (head = "INSERT" AndAlso sawValues) OrElse
                                {"UPDATE", "DELETE", "SET", "DROP", "TRUNCATE", "USE", "BACKUP", "RESTORE", "ALTER", "BEGIN", "COMMIT", "ROLLBACK"}.Contains(head) OrElse
                                (head = "CREATE" AndAlso head2 <> "")
                        End If
                    End If
                    If split Then flush() : head = u Else If head2 = "" Then head2 = u
                End If
                If u = "VALUES" Then sawValues = True
                If u = "SET" Then sawSet = True
            End If
            cur.Add(t)
        Next
        flush()
        Return res
    End Function

    Public Function Translate(batch As String) As List(Of Stmt)
        Dim i = 0
        Dim top = Tree(Tokenize(batch), i, 0)
        Return SplitStmts(top).Select(Function(l) TranslateStmt(l)).ToList()
    End Function

    Function TranslateStmt(l As List(Of Tk)) As Stmt
        Dim s = Sigs(l), st As New Stmt()
        Dim h = s(0).U(), s2 = If(s.Count > 1, s(1), Nothing)
        st.Head = h
        Select Case h
            Case "SET"
                If s2 IsNot Nothing AndAlso s2.T.StartsWith("@") Then Throw New Exception("Variables are not supported by the SQL Server stand-in (SET " & s2.T & ").")
                st.Kind = If(s2 IsNot Nothing AndAlso s2.U() = "NOCOUNT", "nocount", "noop")
                st.Flag = s.Count > 2 AndAlso s(2).U() = "ON"
            Case "USE"
                st.Kind = "use" : st.Arg1 = Unquote(s2)
            Case "BACKUP", "RESTORE"
                If s2 Is Nothing OrElse s2.U() <> "DATABASE" Then Throw New Exception(h & " " & s2?.T & " is not supported by the SQL Server stand-in.")
                st.Kind = h.ToLowerInvariant() : st.Arg1 = Unquote(s(2))
                Dim k = s.FindIndex(Function(x) x.IsW("DISK"))
                Dim p = s.Skip(k + 1).FirstOrDefault(Function(x) x.K = "s"c)
                If k < 0 OrElse p Is Nothing Then Throw New Exception(h & " needs DISK = N'path'.")
                st.Arg2 = Unquote(p)
            Case "TRUNCATE"
                st.Sql = "DELETE FROM " & R(l.Skip(l.IndexOf(s(2))).ToList(), False)
            Case "BEGIN"
                st.Sql = "BEGIN"
            Case "COMMIT", "ROLLBACK"
                st.Sql = h
            Case "CREATE"
                st.Sql = If(s2 IsNot Nothing AndAlso s2.U() = "TABLE", CreateTable(l), R(l, True))
            Case "DROP", "ALTER"
                st.Sql = R(l, True)
            Case Else
                st.Sql = R(l, False)
        End Select
        Return st
    End Function

    Function SplitArgs(l As List(Of Tk)) As List(Of List(Of Tk))
        Dim res As New List(Of List(Of Tk)), cur As New List(Of Tk)
        For Each t In l
            If t.K = "o"c AndAlso t.T = "," Then res.Add(cur) : cur = New List(Of Tk) Else cur.Add(t)
        Next
        res.Add(cur)
        Return res
    End Function

    ' Renders a token list as SQLite text.
    Function R(l As List(Of Tk), ddl As Boolean) As String
        Dim sb As New StringBuilder(), limit As String = Nothing, i = 0
        While i < l.Count
            Dim t = l(i), j = Sig(l, i + 1)
            Dim nx = If(j < l.Count, l(j), Nothing)
            Select Case t.K
                Case "w"c
                    Dim u = t.U()
                    If nx IsNot Nothing AndAlso nx.K = "g"c AndAlso Funcs.Contains(u) Then
                        Dim f = Func(u, nx.Kids, ddl)
                        Dim pv = PrevSig(l, i)
                        If ddl AndAlso pv IsNot Nothing AndAlso pv.IsW("DEFAULT") Then f = "(" & f & ")"
                        sb.Append(f) : i = j + 1 : Continue While
                    End If
                    Select Case u
                        Case "TOP"
                            If nx IsNot Nothing Then
                                limit = R(New List(Of Tk) From {nx}, ddl)
                                i = j + 1 : Continue While
                            End If
                        Case "@@IDENTITY" : sb.Append("last_insert_rowid()") : i += 1 : Continue While
                        Case "@@ROWCOUNT" : sb.Append("changes()") : i += 1 : Continue While
                        Case "DBO"
                            If nx IsNot Nothing AndAlso nx.T = "." Then i = j + 1 : Continue While
                        Case "WITH"
                            If nx IsNot Nothing AndAlso nx.K = "g"c AndAlso (ddl OrElse IsHint(nx)) Then i = j + 1 : Continue While
                        Case "CLUSTERED", "NONCLUSTERED"
                            If ddl Then i += 1 : Continue While
                        Case "ON"
                            If ddl AndAlso nx IsNot Nothing AndAlso nx.K = "n"c AndAlso nx.U() = """PRIMARY""" Then i = j + 1 : Continue While
                        Case "TEXTIMAGE_ON", "COLLATE"
                            If ddl AndAlso nx IsNot Nothing Then i = j + 1 : Continue While
                    End Select
                    sb.Append(If(t.T.StartsWith("@") AndAlso Not t.T.StartsWith("@@"), t.T.ToLowerInvariant(), t.T))
                Case "n"c
                    If t.U() = """DBO""" AndAlso nx IsNot Nothing AndAlso nx.T = "." Then i = j + 1 : Continue While
                    sb.Append(t.T)
                Case "g"c
                    If Not IsHint(t) Then sb.Append("(").Append(R(t.Kids, ddl)).Append(")")
                Case "o"c
                    Dim pv = PrevSig(l, i)
                    If t.T = "+" AndAlso (StrOperand(l, i, -1) OrElse StrOperand(l, j, 1)) Then sb.Append("||") Else sb.Append(t.T)
                Case Else
                    sb.Append(t.T)
            End Select
            i += 1
        End While
        If limit IsNot Nothing Then sb.Append(" LIMIT ").Append(limit)
        Return sb.ToString()
    End Function

    ReadOnly StrFuncs As New HashSet(Of String)({"LEFT", "RIGHT", "SUBSTRING", "LTRIM", "RTRIM", "UPPER", "LOWER", "REPLACE", "CHAR", "NCHAR", "SPACE", "REPLICATE", "STR"})
    ' Is the operand before (dir -1, at i = the operator) or after (dir 1, at i) a '+' a string literal or a string-valued call?
    Function StrOperand(l As List(Of Tk), i As Integer, dir As Integer) As Boolean
        Dim t As Tk, g As Tk
        If dir < 0 Then
            t = PrevSig(l, i)
            If t Is Nothing OrElse t.K = "s"c Then Return t IsNot Nothing
            If t.K <> "g"c Then Return False
            g = t : t = PrevSig(l, l.IndexOf(g))
        Else
            If i >= l.Count Then Return False
            t = l(i)
            If t.K = "s"c Then Return True
            Dim j = Sig(l, i + 1)
            g = If(j < l.Count, l(j), Nothing)
        End If
        If t Is Nothing OrElse t.K <> "w"c OrElse g Is Nothing OrElse g.K <> "g"c Then Return False
        If StrFuncs.Contains(t.U()) Then Return True
        If t.IsW("CAST") Then Dim k = g.Kids.FindLastIndex(Function(x) x.IsW("AS")) : Return k >= 0 AndAlso g.Kids.Skip(k + 1).Any(Function(x) TextTypes.Contains(Unquote(x).ToUpperInvariant()))
        If t.IsW("CONVERT") Then Return Sigs(g.Kids).Take(1).Any(Function(x) TextTypes.Contains(Unquote(x).ToUpperInvariant()))
        Return False
    End Function

    Function IsHint(g As Tk) As Boolean
        Dim s = Sigs(g.Kids)
        Return s.Count > 0 AndAlso s(0).K = "w"c AndAlso Hints.Contains(s(0).U())
    End Function

    Function Func(u As String, kids As List(Of Tk), ddl As Boolean) As String
        Dim raw = SplitArgs(kids)
        Dim a = raw.Select(Function(x) R(x, ddl).Trim()).ToList()
        Dim unit = If(raw.Count > 0, Unquote(Sigs(raw(0)).FirstOrDefault()).ToUpperInvariant(), "")
        Dim need = Sub(n As Integer)
                       If a.Count < n Then Throw New Exception("The " & u.ToLower() & " function requires " & n & " argument(s).")
                   End Sub
        Select Case u
            Case "GETDATE" : Return "datetime('now','localtime')"
            Case "GETUTCDATE" : Return "datetime('now')"
            Case "SCOPE_IDENTITY" : Return "last_insert_rowid()"
            Case "ISNULL" : need(2) : Return "ifnull(" & a(0) & ", " & a(1) & ")"
            Case "LEN" : need(1) : Return "length(rtrim(" & a(0) & "))"
            Case "DATALENGTH" : need(1) : Return "length(" & a(0) & ")"
            Case "SUBSTRING" : need(3) : Return "substr(" & String.Join(", ", a) & ")"
            Case "LEFT" : need(2) : Return "substr(" & a(0) & ", 1, " & a(1) & ")"
            Case "RIGHT" : need(2) : Return "substr(" & a(0) & ", -(" & a(1) & "))"
            Case "CHARINDEX"
                need(2)
                If a.Count = 2 Then Return "instr(" & a(1) & ", " & a(0) & ")"
                Dim f = "instr(substr(" & a(1) & ", " & a(2) & "), " & a(0) & ")"
                Return "(CASE WHEN " & f & " > 0 THEN " & f & " + (" & a(2) & ") - 1 ELSE 0 END)"
            Case "YEAR", "MONTH", "DAY" : need(1) : Return DatePart(u, a(0))
            Case "DATEPART" : need(2) : Return DatePart(unit, a(1))
            Case "DATEDIFF" : need(3) : Return DateDiff(unit, "tsqldate(" & a(1) & ")", "tsqldate(" & a(2) & ")")
            Case "DATEADD" : need(3) : Return DateAdd(unit, a(1), a(2))
            Case "CAST"
                Dim k = kids.FindLastIndex(Function(x) x.IsW("AS"))
                If k < 0 Then Throw New Exception("Incorrect syntax near 'CAST'.")
                Return CastTo(R(kids.Take(k).ToList(), ddl), kids.Skip(k + 1).ToList(), Nothing)
            Case "CONVERT"
                need(2)
                Return CastTo(a(1), raw(0), If(a.Count > 2, a(2), Nothing))
        End Select
        Return u
    End Function

    Function DatePart(unit As String, x As String) As String
        Dim d = "tsqldate(" & x & ")"
        Select Case unit
            Case "YEAR", "YY", "YYYY" : Return "CAST(strftime('%Y', " & d & ") AS INTEGER)"
            Case "MONTH", "MM", "M" : Return "CAST(strftime('%m', " & d & ") AS INTEGER)"
            Case "DAY", "DD", "D" : Return "CAST(strftime('%d', " & d & ") AS INTEGER)"
            Case "HOUR", "HH" : Return "CAST(strftime('%H', " & d & ") AS INTEGER)"
            Case "MINUTE", "MI", "N" : Return "CAST(strftime('%M', " & d & ") AS INTEGER)"
            Case "SECOND", "SS", "S" : Return "CAST(strftime('%S', " & d & ") AS INTEGER)"
            Case "DAYOFYEAR", "DY", "Y" : Return "CAST(strftime('%j', " & d & ") AS INTEGER)"
            Case "WEEKDAY", "DW" : Return "(CAST(strftime('%w', " & d & ") AS INTEGER) + 1)"
            Case "QUARTER", "QQ", "Q" : Return "((CAST(strftime('%m', " & d & ") AS INTEGER) + 2) / 3)"
            Case "WEEK", "WK", "WW" : Return "(CAST(strftime('%W', " & d & ") AS INTEGER) + 1)"
        End Select
        Throw New Exception("'" & unit & "' is not a recognized datepart option.")
    End Function

    ' DATEDIFF: number of unit boundaries crossed from a to b (both already wrapped in tsqldate).
    Function DateDiff(unit As String, a As String, b As String) As String
        Dim f = Function(fmt As String, x As String) "CAST(strftime('" & fmt & "', " & x & ") AS INTEGER)"
        Dim secs = Function(fmt As String, x As String) "CAST(strftime('%s', strftime('" & fmt & "', " & x & ")) AS INTEGER)"
        Select Case unit
            Case "DAY", "DD", "D" : Return "CAST(julianday(date(" & b & ")) - julianday(date(" & a & ")) AS INTEGER)"
            Case "HOUR", "HH" : Return "((" & secs("%Y-%m-%d %H:00:00", b) & " - " & secs("%Y-%m-%d %H:00:00", a) & ") / 3600)"
            Case "MINUTE", "MI", "N" : Return "((" & secs("%Y-%m-%d %H:%M:00", b) & " - " & secs("%Y-%m-%d %H:%M:00", a) & ") / 60)"
            Case "SECOND", "SS", "S" : Return "(" & f("%s", b) & " - " & f("%s", a) & ")"
            Case "MONTH", "MM", "M" : Return "((" & f("%Y", b) & " * 12 + " & f("%m", b) & ") - (" & f("%Y", a) & " * 12 + " & f("%m", a) & "))"
            Case "QUARTER", "QQ", "Q" : Return "((" & f("%Y", b) & " * 4 + (" & f("%m", b) & " - 1) / 3) - (" & f("%Y", a) & " * 4 + (" & f("%m", a) & " - 1) / 3))"
            Case "YEAR", "YY", "YYYY" : Return "(" & f("%Y", b) & " - " & f("%Y", a) & ")"
            Case "WEEK", "WK", "WW"
                Return "(CAST((julianday(date(" & b & ")) - 2415019.5) / 7 AS INTEGER) - CAST((julianday(date(" & a & ")) - 2415019.5) / 7 AS INTEGER))"
        End Select
        Throw New Exception("'" & unit & "' is not a recognized datediff option.")
    End Function

    Function DateAdd(unit As String, n As String, d As String) As String
        Dim m As String
        Select Case unit
            Case "YEAR", "YY", "YYYY" : m = "(" & n & ") || ' years', 'floor'"
            Case "QUARTER", "QQ", "Q" : m = "((" & n & ") * 3) || ' months', 'floor'"
            Case "MONTH", "MM", "M" : m = "(" & n & ") || ' months', 'floor'"
            Case "WEEK", "WK", "WW" : m = "((" & n & ") * 7) || ' days'"
            Case "DAY", "DD", "D", "DAYOFYEAR", "DY", "Y", "WEEKDAY", "DW" : m = "(" & n & ") || ' days'"
            Case "HOUR", "HH" : m = "(" & n & ") || ' hours'"
            Case "MINUTE", "MI", "N" : m = "(" & n & ") || ' minutes'"
            Case "SECOND", "SS", "S" : m = "(" & n & ") || ' seconds'"
            Case Else : Throw New Exception("'" & unit & "' is not a recognized dateadd option.")
        End Select
        Return "datetime(tsqldate(" & d & "), " & m & ")"
    End Function

    ' CAST/CONVERT to a SQL Server type.
    Function CastTo(x As String, typ As List(Of Tk), style As String) As String
        Dim s = Sigs(typ)
        Dim b = If(s.Count > 0, Unquote(s(0)).ToUpperInvariant(), "")
        Dim lenG = s.FirstOrDefault(Function(t) t.K = "g"c)
        Dim n = If(lenG IsNot Nothing, Sigs(lenG.Kids).FirstOrDefault()?.T, Nothing)
        If n IsNot Nothing AndAlso Not n.All(AddressOf Char.IsDigit) Then n = Nothing
        If TextTypes.Contains(b) Then
            Dim v = "CAST(" & x & " AS TEXT)"
            If style IsNot Nothing Then
                Dim d = "tsqldate(" & x & ")"
                Select Case style.Trim()
                    Case "111" : v = "replace(date(" & d & "), '-', '/')"
                    Case "112" : v = "strftime('%Y%m%d', " & d & ")"
                    Case "108", "8" : v = "time(" & d & ")"
                    Case "23" : v = "date(" & d & ")"
                    Case Else : v = d
                End Select
            End If
            Return If(n IsNot Nothing, "substr(" & v & ", 1, " & n & ")", v)
        End If
        Select Case b
            Case "INT", "BIGINT", "SMALLINT", "TINYINT", "BIT", "INTEGER" : Return "CAST(" & x & " AS INTEGER)"
            Case "FLOAT", "REAL", "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY" : Return "CAST(" & x & " AS REAL)"
            Case "DATETIME", "SMALLDATETIME", "DATETIME2" : Return "tsqldate(" & x & ")"
            Case "DATE" : Return "date(tsqldate(" & x & "))"
        End Select
        Return "CAST(" & x & " AS " & R(typ, False).Trim() & ")"
    End Function

    ' CREATE TABLE: identity columns, COLLATE NOCASE on text types, DEFAULT getdate(), SQL Server storage options.
    Function CreateTable(l As List(Of Tk)) As String
        Dim gi = l.FindIndex(Function(t) t.K = "g"c)
        If gi < 0 Then Return R(l, True)
        Dim defs = SplitArgs(l(gi).Kids).Select(Function(d) Sigs(d)).Where(Function(d) d.Count > 0).ToList()
        Dim idCol As String = Nothing
        For Each d In defs
            If d.Any(Function(t) t.IsW("IDENTITY")) Then idCol = Unquote(d(0)).ToUpperInvariant()
        Next
        Dim parts As New List(Of String), dates As New List(Of Tk)
        For Each d In defs
            Dim f = d(0)
            If f.IsW("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then
                Dim pkg = d.LastOrDefault(Function(t) t.K = "g"c)
                If idCol IsNot Nothing AndAlso d.Any(Function(t) t.IsW("PRIMARY")) AndAlso pkg IsNot Nothing Then
                    Dim cols = Sigs(pkg.Kids).Where(Function(t) t.K <> "o"c AndAlso Not t.IsW("ASC", "DESC")).ToList()
                    If cols.Count = 1 AndAlso Unquote(cols(0)).ToUpperInvariant() = idCol Then Continue For
                End If
                parts.Add(Spaced(d))
                Continue For
            End If
            Dim typ = If(d.Count > 1, d(1), New Tk("w"c, ""))
            Dim typText = Unquote(typ), rest = 2
            If d.Count > 2 AndAlso d(2).K = "g"c Then
                Dim inner = Sigs(d(2).Kids)
                If inner.All(Function(t) t.K = "d"c OrElse t.T = ",") Then typText &= "(" & String.Join("", inner.Select(Function(t) t.T)) & ")"
                rest = 3
            End If
            Dim tail = d.Skip(rest).ToList()
            If d.Any(Function(t) t.IsW("IDENTITY")) Then
                Dim keep As New List(Of Tk), k = 0
                While k < tail.Count
                    Dim t = tail(k)
                    If t.IsW("IDENTITY") Then
                        If k + 1 < tail.Count AndAlso tail(k + 1).K = "g"c Then k += 1
                    ElseIf t.IsW("NOT") AndAlso k + 1 < tail.Count AndAlso tail(k + 1).IsW("NULL") Then
                        k += 1
                    ElseIf t.IsW("PRIMARY") AndAlso k + 1 < tail.Count AndAlso tail(k + 1).IsW("KEY") Then
                        k += 1
                    ElseIf Not t.IsW("NULL", "CLUSTERED", "NONCLUSTERED") Then
                        keep.Add(t)
                    End If
                    k += 1
                End While
                parts.Add((f.T & " INTEGER PRIMARY KEY AUTOINCREMENT " & Spaced(keep)).Trim())
            Else
                Dim coll = If(TextTypes.Contains(Unquote(typ).ToUpperInvariant()), " COLLATE NOCASE", "")
                If {"DATETIME", "SMALLDATETIME", "DATETIME2", "DATE"}.Contains(Unquote(typ).ToUpperInvariant()) Then dates.Add(f)
                parts.Add((f.T & " " & typText & coll & " " & Spaced(tail)).Trim())
            End If
        Next
        Dim sql = R(l.Take(gi).ToList(), True) & "(" & vbLf & "  " & String.Join("," & vbLf & "  ", parts) & vbLf & ")" & R(l.Skip(gi + 1).ToList(), True)
        ' SQL Server converts a date sent as text in another form (e.g. '2025/1/2 13:04:05') on the way in:
        ' triggers store such values as 'yyyy-MM-dd HH:mm:ss' so that they sort and compare alike.
        Dim tbl = Unquote(Sigs(l.Take(gi).ToList()).Last())
        For Each c In dates
            Dim col = "[" & Unquote(c) & "]"
            For Each ev In {"INSERT", "UPDATE OF " & col}
                sql &= ";" & vbLf & "CREATE TRIGGER [tsqldate_" & tbl & "_" & Unquote(c) & "_" & ev(0) & "] AFTER " & ev & " ON [" & tbl &
                    "] FOR EACH ROW WHEN NEW." & col & " <> tsqldate(NEW." & col & ") BEGIN UPDATE [" & tbl & "] SET " & col &
                    " = tsqldate(NEW." & col & ") WHERE rowid = NEW.rowid; END"
            Next
        Next
        Return sql
    End Function

    Function Spaced(toks As List(Of Tk)) As String
        Dim l As New List(Of Tk)
        For Each t In toks
            If l.Count > 0 Then l.Add(New Tk(" "c, " "))
            l.Add(t)
        Next
        Return R(l, True)
    End Function
End Module
