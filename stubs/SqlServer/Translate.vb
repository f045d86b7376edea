' Stands in for MS SQL Server (TDS 7.4 over SQLite) because SQL Server cannot be had here.
' T-SQL -> SQLite: a small tokenizer, a parenthesis tree, statement splitting and rewriting.
' Only what the forum's SQL uses is translated (src/, src/Database/*.sql, stubs/SQLDMO).
Imports System.Text

Public Class Tk
    Public Kind As Char ' w word, n quoted name, s string, d number, o operator, " " space, g group
    Public Text As String
    Public Kids As List(Of Tk)
    Public Sub New(kind As Char, text As String)
        Me.Kind = kind : Me.Text = text
    End Sub
    Public Function Upper() As String
        Return If(Text, "").ToUpperInvariant()
    End Function
    Public Function IsWord(ParamArray ws As String()) As Boolean
        Return Kind = "w"c AndAlso ws.Contains(Upper())
    End Function
End Class

Public Class Stmt
    Public Kind As String = "sql" ' sql, backup, restore
    Public Sql, Head, DbName, DiskPath As String
End Class

Public Module Translator
    ''' <summary>
    ''' Only these four functions are rewritten; any other function name passes through to SQLite as
    ''' written.
    ''' </summary>
    ReadOnly Funcs As New HashSet(Of String)({"GETDATE", "ISNULL", "SCOPE_IDENTITY", "DATEDIFF"})

    Public Function Tokenize(s As String) As List(Of Tk)
        Dim r As New List(Of Tk), i = 0, n = s.Length
        While i < n
            Dim c = s(i), st = i
            Dim nx = If(i + 1 < n, s(i + 1), ChrW(0))
            If Char.IsWhiteSpace(c) Then
                While i < n AndAlso Char.IsWhiteSpace(s(i)) : i += 1 : End While
                r.Add(New Tk(" "c, s.Substring(st, i - st)))
            ElseIf c = "-"c AndAlso nx = "-"c Then
                ' Line comments become one space, but block comments are not recognized, so a
                ' quote or bracket inside one is read as code, while SQL Server ignores their
                ' contents.
                While i < n AndAlso s(i) <> vbLf : i += 1 : End While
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
            ElseIf c = "["c Then
                Dim sb As New StringBuilder()
                i += 1
                Do
                    If i >= n Then Throw New Exception("Unclosed quoted identifier near '" & s.Substring(st) & "'.")
                    If s(i) = "]"c Then
                        If i + 1 < n AndAlso s(i + 1) = "]"c Then sb.Append("]"c) : i += 2 Else i += 1 : Exit Do
                    Else
                        sb.Append(s(i)) : i += 1
                    End If
                Loop
                r.Add(New Tk("n"c, """" & sb.ToString().Replace("""", """""") & """"))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c Then
                While i < n AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "_"c OrElse s(i) = "@"c) : i += 1 : End While
                r.Add(New Tk("w"c, s.Substring(st, i - st)))
            ElseIf Char.IsDigit(c) Then
                While i < n AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
                r.Add(New Tk("d"c, s.Substring(st, i - st)))
            Else
                i += 1
                r.Add(New Tk("o"c, s.Substring(st, 1)))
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
            If t.Kind = "o"c AndAlso t.Text = "(" Then
                Dim g As New Tk("g"c, "")
                g.Kids = Tree(toks, i, depth + 1)
                l.Add(g)
            ElseIf t.Kind = "o"c AndAlso t.Text = ")" Then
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
        While i < l.Count AndAlso l(i).Kind = " "c : i += 1 : End While
        Return i
    End Function
    Function PrevSig(l As List(Of Tk), i As Integer) As Tk
        i -= 1
        While i >= 0 AndAlso l(i).Kind = " "c : i -= 1 : End While
        Return If(i >= 0, l(i), Nothing)
    End Function
    Function Sigs(l As List(Of Tk)) As List(Of Tk)
        Return l.Where(Function(t) t.Kind <> " "c).ToList()
    End Function
    Function Unquote(t As Tk) As String
        If t Is Nothing Then Return ""
        If t.Kind = "n"c Then Return t.Text.Substring(1, t.Text.Length - 2).Replace("""""", """")
        If t.Kind = "s"c Then Return t.Text.Substring(1, t.Text.Length - 2).Replace("''", "'")
        Return t.Text
    End Function

    ' Splits a batch into statements on ';' at top level (the forum writes "...; Select SCOPE_IDENTITY()").
    Function SplitStmts(top As List(Of Tk)) As List(Of List(Of Tk))
        Dim res As New List(Of List(Of Tk)), cur As New List(Of Tk)
        For Each t In top
            If t.Kind = "o"c AndAlso t.Text = ";" Then
                If cur.Any(Function(x) x.Kind <> " "c) Then res.Add(cur)
                cur = New List(Of Tk)
            Else
                cur.Add(t)
            End If
        Next
        If cur.Any(Function(x) x.Kind <> " "c) Then res.Add(cur)
        Return res
    End Function

    Public Function Translate(batch As String) As List(Of Stmt)
        Dim i = 0
        Dim top = Tree(Tokenize(batch), i, 0)
        Return SplitStmts(top).Select(Function(l) TranslateStmt(l)).ToList()
    End Function

    Function TranslateStmt(l As List(Of Tk)) As Stmt
        Dim s = Sigs(l), st As New Stmt()
        Dim head = s(0).Upper(), second = If(s.Count > 1, s(1), Nothing)
        st.Head = head
        Select Case head
            Case "BACKUP", "RESTORE" ' stubs/SQLDMO: BACKUP DATABASE [db] TO DISK = N'path' ..., RESTORE DATABASE [db] FROM DISK = N'path' ...
                ' Only BACKUP DATABASE and RESTORE DATABASE to or from DISK are taken, and every
                ' option after the path is ignored, while SQL Server also backs up logs and files
                ' and honours those options.
                If second Is Nothing OrElse second.Upper() <> "DATABASE" Then Throw New Exception(head & " " & second?.Text & " is not supported by the SQL Server stand-in.")
                st.Kind = head.ToLowerInvariant() : st.DbName = Unquote(s(2))
                Dim k = s.FindIndex(Function(x) x.IsWord("DISK"))
                Dim p = s.Skip(k + 1).FirstOrDefault(Function(x) x.Kind = "s"c)
                If k < 0 OrElse p Is Nothing Then Throw New Exception(head & " needs DISK = N'path'.")
                st.DiskPath = Unquote(p)
            Case "CREATE"
                st.Sql = If(second IsNot Nothing AndAlso second.Upper() = "TABLE", CreateTable(l), Render(l))
            Case Else
                st.Sql = Render(l)
        End Select
        Return st
    End Function

    Function SplitArgs(l As List(Of Tk)) As List(Of List(Of Tk))
        Dim res As New List(Of List(Of Tk)), cur As New List(Of Tk)
        For Each t In l
            If t.Kind = "o"c AndAlso t.Text = "," Then res.Add(cur) : cur = New List(Of Tk) Else cur.Add(t)
        Next
        res.Add(cur)
        Return res
    End Function

    ' Renders a token list as SQLite text.
    Function Render(l As List(Of Tk)) As String
        Dim sb As New StringBuilder(), limit As String = Nothing, i = 0
        While i < l.Count
            Dim t = l(i), j = Sig(l, i + 1)
            Dim nx = If(j < l.Count, l(j), Nothing)
            Select Case t.Kind
                Case "w"c
                    Dim u = t.Upper()
                    If nx IsNot Nothing AndAlso nx.Kind = "g"c AndAlso Funcs.Contains(u) Then
                        Dim f = Func(u, nx.Kids)
                        ' a column's DEFAULT getdate() in the schema: SQLite wants an expression default in parentheses
                        Dim pv = PrevSig(l, i)
                        If pv IsNot Nothing AndAlso pv.IsWord("DEFAULT") Then f = "(" & f & ")"
                        sb.Append(f) : i = j + 1 : Continue While
                    End If
                    ' TOP n becomes a LIMIT added at the end of the whole rendered statement;
                    ' PERCENT or WITH TIES get no special handling.
                    If u = "TOP" AndAlso nx IsNot Nothing Then
                        limit = Render(New List(Of Tk) From {nx})
                        i = j + 1 : Continue While
                    End If
                    sb.Append(If(t.Text.StartsWith("@"), t.Text.ToLowerInvariant(), t.Text))
                Case "g"c
                    sb.Append("(").Append(Render(t.Kids)).Append(")")
                Case Else
                    sb.Append(t.Text)
            End Select
            i += 1
        End While
        If limit IsNot Nothing Then sb.Append(" LIMIT ").Append(limit)
        Return sb.ToString()
    End Function

    Function Func(u As String, kids As List(Of Tk)) As String
        Dim raw = SplitArgs(kids)
        Dim a = raw.Select(Function(x) Render(x).Trim()).ToList()
        Dim need = Sub(n As Integer)
                       If a.Count < n Then Throw New Exception("The " & u.ToLower() & " function requires " & n & " argument(s).")
                   End Sub
        Select Case u
            ' Gives local time to the whole second, while GETDATE in SQL Server also carries
            ' milliseconds.
            Case "GETDATE" : Return "datetime('now','localtime')"
            Case "SCOPE_IDENTITY" : Return "last_insert_rowid()"
            Case "ISNULL" : need(2) : Return "ifnull(" & a(0) & ", " & a(1) & ")"
            Case "DATEDIFF"
                need(3)
                Return DateDiff(Unquote(Sigs(raw(0)).FirstOrDefault()).ToUpperInvariant(), "tsqldate(" & a(1) & ")", "tsqldate(" & a(2) & ")")
        End Select
        Return u
    End Function

    ' DATEDIFF: number of unit boundaries crossed from a to b (both already wrapped in tsqldate).
    ' The forum counts days (D) and hours (hh).
    Function DateDiff(unit As String, a As String, b As String) As String
        ' Only the exact spellings D and HH are handled; other units, and forms such as DAY or DD
        ' that SQL Server accepts, raise an error here.
        Select Case unit
            Case "D" : Return "CAST(julianday(date(" & b & ")) - julianday(date(" & a & ")) AS INTEGER)"
            Case "HH"
                Dim secs = Function(x As String) "CAST(strftime('%s', strftime('%Y-%m-%d %H:00:00', " & x & ")) AS INTEGER)"
                Return "((" & secs(b) & " - " & secs(a) & ") / 3600)"
        End Select
        Throw New Exception("'" & unit & "' is not a recognized datediff option.")
    End Function

    ' CREATE TABLE as src/Database/ObvoTorForum.sql writes it: "[Col] type[(n)] [NOT NULL] [DEFAULT x]" per column,
    ' "[ID] int IDENTITY(1,1) PRIMARY KEY" for the identity column; COLLATE NOCASE on the text types.
    Function CreateTable(l As List(Of Tk)) As String
        Dim gi = l.FindIndex(Function(t) t.Kind = "g"c)
        Dim defs = SplitArgs(l(gi).Kids).Select(Function(d) Sigs(d)).Where(Function(d) d.Count > 0).ToList()
        Dim parts As New List(Of String), dates As New List(Of Tk)
        For Each d In defs
            Dim f = d(0)
            If d.Any(Function(t) t.IsWord("IDENTITY")) Then
                ' The seed and increment inside IDENTITY and any other words of that column are
                ' dropped, so numbering always starts at 1 and steps by 1.
                parts.Add(f.Text & " INTEGER PRIMARY KEY AUTOINCREMENT")
                Continue For
            End If
            Dim typ = Unquote(d(1)).ToUpperInvariant(), typText = d(1).Text, rest = 2
            If d.Count > 2 AndAlso d(2).Kind = "g"c Then typText &= "(" & Render(d(2).Kids) & ")" : rest = 3
            ' Only NVARCHAR and NTEXT columns compare without regard to case; other text columns
            ' compare case-sensitively in SQLite, whatever collation SQL Server would give them.
            Dim coll = If(typ = "NVARCHAR" OrElse typ = "NTEXT", " COLLATE NOCASE", "")
            If typ = "DATETIME" Then dates.Add(f)
            parts.Add((f.Text & " " & typText & coll & " " & Spaced(d.Skip(rest).ToList())).Trim())
        Next
        Dim sql = Render(l.Take(gi).ToList()) & "(" & vbLf & "  " & String.Join("," & vbLf & "  ", parts) & vbLf & ")" & Render(l.Skip(gi + 1).ToList())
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
        Return Render(l)
    End Function
End Module
