' Stands in for MS SQL Server (TDS 7.4 over SQLite) because SQL Server cannot be had here.
' TDS layer: packets, PRELOGIN, LOGIN7, SQL batch, RPC, token writers.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Collections.Concurrent

Partial Public Class Session
    Public Shared All As New ConcurrentDictionary(Of Integer, Session)
    Shared nextSpid As Integer = 51
    Public Spid As Integer
    Public Db As String = "master"
    Public PacketSize As Integer = 4096
    Public Errors As New List(Of String)
    ReadOnly client As TcpClient
    ReadOnly net As NetworkStream
    ReadOnly o As New MemoryStream()
    ReadOnly w As BinaryWriter

    Public Sub New(c As TcpClient)
        client = c
        If c IsNot Nothing Then net = c.GetStream()
        w = New BinaryWriter(o, Encoding.Unicode)
        Spid = Threading.Interlocked.Increment(nextSpid)
    End Sub

    Public Sub Kill()
        Try : client?.Client.Shutdown(SocketShutdown.Both) : client?.Close() : Catch : End Try
    End Sub

    Public Sub Run()
        All(Spid) = Me
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                Errors.Clear()
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : Login(msg)
                    Case &H1 : Execute(Encoding.Unicode.GetString(msg, SkipHeaders(msg), msg.Length - SkipHeaders(msg)), Nothing, False)
                    Case &H3 : Rpc(msg)
                    Case &H6 : Done(&HFD, &H20, 0, 0)
                    Case Else : SendError("Unsupported TDS request type " & type) : Done(&HFD, 2, 0, 0)
                End Select
                Flush()
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("session " & Spid & ": " & ex.ToString())
        Finally
            Dim removed As Session = Nothing
            All.TryRemove(Spid, removed)
            CloseDb()
            Kill()
        End Try
    End Sub

    ' ---- packets ----
    Sub ReadFull(buf As Byte(), off As Integer, n As Integer)
        While n > 0
            Dim r = net.Read(buf, off, n)
            If r <= 0 Then Throw New IOException("closed")
            off += r : n -= r
        End While
    End Sub

    Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream(), h(7) As Byte, first = True
        Do
            Try
                ReadFull(h, 0, 8)
            Catch ex As IOException
                If first Then Return Nothing Else Throw
            End Try
            If first Then type = h(0) : status = h(1)
            first = False
            Dim len = (CInt(h(2)) << 8) Or h(3)
            Dim body(len - 9) As Byte
            ReadFull(body, 0, len - 8)
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Sub Flush()
        w.Flush()
        Dim data = o.ToArray()
        o.SetLength(0)
        If net Is Nothing Then Return
        If Environment.GetEnvironmentVariable("SQLSTANDIN_DEBUG") = "1" Then Console.WriteLine("> " & BitConverter.ToString(data))
        Dim max = PacketSize - 8, pos = 0, id = 1
        Do
            Dim n = Math.Min(max, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim p(n + 7) As Byte
            p(0) = 4 : p(1) = If(last, CByte(1), CByte(0))
            p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And 255)
            p(4) = CByte(Spid >> 8) : p(5) = CByte(Spid And 255) : p(6) = CByte(id And 255)
            Buffer.BlockCopy(data, pos, p, 8, n)
            net.Write(p, 0, p.Length)
            pos += n : id += 1
            If last Then Exit Do
        Loop
    End Sub

    Shared Function SkipHeaders(m As Byte()) As Integer
        If m.Length >= 4 Then
            Dim total = BitConverter.ToInt32(m, 0)
            If total >= 4 AndAlso total <= m.Length AndAlso total < 1024 Then Return total
        End If
        Return 0
    End Function

    ' ---- token writers ----
    Sub BVar(s As String)
        If s.Length > 255 Then s = s.Substring(0, 255)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub UsVar(s As String)
        w.Write(CUShort(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub Tok(token As Byte, body As Action)
        w.Write(token) : w.Flush()
        Dim at = o.Position
        w.Write(CUShort(0)) : body() : w.Flush()
        Dim fin = o.Position
        o.Position = at : w.Write(CUShort(fin - at - 2)) : w.Flush() : o.Position = fin
    End Sub
    Public Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
    End Sub
    Public Sub SendError(msg As String, Optional number As Integer = 50000)
        Errors.Add(msg)
        Tok(&HAA, Sub()
                      w.Write(number) : w.Write(CByte(1)) : w.Write(CByte(16))
                      UsVar(msg) : BVar("OBVOTOR-SQL") : BVar("") : w.Write(1)
                  End Sub)
    End Sub
    Sub EnvChange(type As Byte, newV As String, oldV As String)
        Tok(&HE3, Sub()
                      w.Write(type) : BVar(newV) : BVar(oldV)
                  End Sub)
    End Sub

    ' ---- PRELOGIN / LOGIN7 ----
    Sub PreLogin()
        ' options: VERSION(0) 6, ENCRYPTION(1) 1, INSTOPT(2) 1, THREADID(3) 0, MARS(4) 1
        Dim lens = {6, 1, 1, 0, 1}, off = 5 * 5 + 1
        For k = 0 To 4
            w.Write(CByte(k)) : w.Write(CByte(off >> 8)) : w.Write(CByte(off And 255))
            w.Write(CByte(0)) : w.Write(CByte(lens(k))) : off += lens(k)
        Next
        w.Write(CByte(&HFF))
        w.Write(New Byte() {15, 0, 7, &HD0, 0, 0}) ' 15.0.2000
        ' Always answers that encryption is not supported, so no TLS handshake follows, while SQL
        ' Server can encrypt the login or the whole connection.
        w.Write(CByte(2)) ' ENCRYPT_NOT_SUP
        w.Write(CByte(0)) ' INSTOPT ok
        w.Write(CByte(0)) ' MARS off
    End Sub

    ''' <summary>
    ''' The user name and password are never read, so every login succeeds unless the database name
    ''' is rejected, while SQL Server authenticates each login.
    ''' </summary>
    Sub Login(m As Byte())
        Dim ps = BitConverter.ToInt32(m, 8)
        If ps >= 512 AndAlso ps <= 32767 Then PacketSize = ps
        Dim dbOff = BitConverter.ToUInt16(m, 68), dbLen = BitConverter.ToUInt16(m, 70)
        Dim dbName = If(dbLen > 0, Encoding.Unicode.GetString(m, dbOff, dbLen * 2), "master")
        Try
            CheckDbName(dbName)
        Catch ex As Exception
            SendError(ex.Message, 4060) : Done(&HFD, 2, 0, 0) : Return
        End Try
        Db = dbName
        EnvChange(1, dbName, "master")
        Tok(&HE3, Sub()
                      w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(New Byte() {9, 4, &HD0, 0, &H34}) : w.Write(CByte(0))
                  End Sub)
        EnvChange(4, PacketSize.ToString(), "4096")
        ' The login acknowledgement reports the fixed version 15.0.2000, the same as the PRELOGIN
        ' reply.
        Tok(&HAD, Sub()
                      w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4})
                      BVar("Microsoft SQL Server") : w.Write(New Byte() {15, 0, 7, &HD0})
                  End Sub)
        Done(&HFD, 0, 0, 0)
    End Sub

    Shared Sub CheckDbName(n As String)
        If n = "" OrElse n.Length > 128 OrElse n.Any(Function(c) Not (Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "-"c)) Then
            Throw New Exception("Cannot open database """ & n & """ requested by the login.")
        End If
    End Sub

    ' ---- RPC ----
    Sub Rpc(m As Byte())
        Dim r As New BinaryReader(New MemoryStream(m), Encoding.Unicode)
        r.BaseStream.Position = SkipHeaders(m)
        While r.BaseStream.Position < m.Length
            Dim nl = r.ReadUInt16(), name As String
            If nl = &HFFFF Then
                ' Only procedure number 10 is known; any other number ends in a could-not-find
                ' error, though SQL Server runs several system procedures by number.
                Dim id = r.ReadUInt16() ' SqlClient sends sp_executesql by its number, 10
                name = If(id = 10, "sp_executesql", "procid " & id)
            Else
                name = Encoding.Unicode.GetString(r.ReadBytes(nl * 2))
            End If
            r.ReadUInt16() ' option flags
            Dim ps As New List(Of KeyValuePair(Of String, Object))
            While r.BaseStream.Position < m.Length
                Dim b = m(CInt(r.BaseStream.Position))
                If b = &HFF OrElse b = &H80 OrElse b = &HFE Then r.ReadByte() : Exit While
                Dim pn = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte() ' status flags
                ps.Add(New KeyValuePair(Of String, Object)(pn, ReadParam(r)))
            End While
            CallProc(name, ps)
        End While
    End Sub

    Sub CallProc(name As String, ps As List(Of KeyValuePair(Of String, Object)))
        Dim n = name.Replace("[", "").Replace("]", "")
        If n.Contains("."c) Then n = n.Substring(n.LastIndexOf("."c) + 1)
        Dim arg = Function(k As String) As String
                      Dim p = ps.FirstOrDefault(Function(x) x.Key.TrimStart("@"c).Equals(k, StringComparison.OrdinalIgnoreCase))
                      ' When no argument has the wanted name, the first argument is used instead,
                      ' while SQL Server rejects a call whose parameter names do not match.
                      If p.Key Is Nothing AndAlso ps.Count > 0 Then p = ps(0)
                      Return If(p.Value Is Nothing OrElse TypeOf p.Value Is DBNull, "", p.Value.ToString())
                  End Function
        Dim ok = True
        Try
            Select Case n.ToLowerInvariant()
                Case "sp_executesql"
                    Dim sql = If(ps.Count > 0, ps(0).Value?.ToString(), "")
                    ok = Execute(sql, ps.Skip(2).ToList(), True)
                Case "zipdata"
                    Vacuum(arg("DataName"))
                Case "killspid"
                    Dim dbn = arg("dbname")
                    For Each s In All.Values
                        If s IsNot Me AndAlso s.Db.Equals(dbn, StringComparison.OrdinalIgnoreCase) Then s.Kill()
                    Next
                Case Else
                    Throw New Exception("Could not find stored procedure '" & name & "'.")
            End Select
        Catch ex As Exception
            SendError(ex.Message, If(ex.Message.StartsWith("Could not find"), 2812, 50000)) : ok = False
        End Try
        If ok Then TokInt(&H79, 0)
        Done(&HFE, If(ok, 0, 2), 0, 0)
    End Sub
    Sub TokInt(token As Byte, v As Integer)
        w.Write(token) : w.Write(v)
    End Sub

    ' Reads TYPE_INFO and value of an RPC parameter; returns a value for SQLite (Long, String, DBNull).
    ' The forum's parameters are Int and BigInt (INTN), DateTime (DATETIMN), NVarChar (NVARCHAR, PLP when long),
    ' NText (NTEXT) and VarChar (BIGVARCHAR, ZipData's @DataName).
    Shared Function ReadParam(r As BinaryReader) As Object
        Dim t = r.ReadByte()
        Select Case t
            Case &H26, &H6F
                r.ReadByte()
                Dim l = r.ReadByte()
                Return If(l = 0, DBNull.Value, DecodeFixed(t, r.ReadBytes(l)))
            Case &HA7, &HE7
                Dim maxLen = r.ReadUInt16()
                ' The collation bytes are skipped, so VarChar text is read as UTF-8, or Latin-1 if
                ' that fails, not in the code page of the collation as SQL Server does.
                r.ReadBytes(5)
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    data = ReadPlp(r)
                Else
                    Dim l = r.ReadUInt16()
                    data = If(l = &HFFFF, Nothing, r.ReadBytes(l))
                End If
                Return DecodeBytes(t, data)
            Case &H63
                r.ReadInt32() : r.ReadBytes(5)
                Dim l = r.ReadInt32()
                Return DecodeBytes(t, If(l = -1, Nothing, r.ReadBytes(l)))
            ' Parameter types other than these five raise an error, while SQL Server accepts every
            ' TDS data type.
            Case Else
                Throw New Exception("Unsupported RPC parameter type 0x" & t.ToString("X2"))
        End Select
    End Function

    Shared Function ReadPlp(r As BinaryReader) As Byte()
        Dim total = r.ReadUInt64()
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim l = r.ReadInt32()
            If l = 0 Then Exit Do
            ms.Write(r.ReadBytes(l), 0, l)
        Loop
        Return ms.ToArray()
    End Function

    Shared Function DecodeBytes(t As Byte, b As Byte()) As Object
        If b Is Nothing Then Return DBNull.Value
        If t <> &HA7 Then Return Encoding.Unicode.GetString(b)
        Try
            Return New UTF8Encoding(False, True).GetString(b)
        Catch ex As DecoderFallbackException
            Return Encoding.Latin1.GetString(b)
        End Try
    End Function

    Shared Function DecodeFixed(t As Byte, b As Byte()) As Object
        ' The milliseconds are added to the time but FormatDate keeps whole seconds only, so they
        ' are lost, while a SQL Server datetime keeps them to about 3 ms.
        If t = &H6F Then Return FormatDate(New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3)))
        Return If(b.Length = 4, CLng(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))
    End Function

    Public Shared Function FormatDate(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
