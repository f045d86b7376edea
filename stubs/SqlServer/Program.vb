' Stands in for MS SQL Server (TDS 7.4 over SQLite) because SQL Server cannot be had here.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Public DataDir As String = "data"

    Function Main(args As String()) As Integer
        Dim port = 1433, script As String = Nothing, scriptDb As String = Nothing
        Dim i = 0
        While i < args.Length
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1)) : i += 2
                Case "--data" : DataDir = args(i + 1) : i += 2
                Case "--script" : scriptDb = args(i + 1) : script = args(i + 2) : i += 3
                Case Else
                    Console.Error.WriteLine("usage: SqlServer [--port N] --data DIR [--script DB FILE]") : Return 2
            End Select
        End While
        Directory.CreateDirectory(DataDir)
        If script IsNot Nothing Then Return RunScript(scriptDb, script)
        ' Listens only on the loopback address, so no other machine can connect, while SQL Server
        ' can take TCP connections on every address of the host.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port & ", data in " & Path.GetFullPath(DataDir))
        Do
            Dim c = listener.AcceptTcpClient()
            c.NoDelay = True
            Dim s As New Session(c)
            Dim t As New Thread(AddressOf s.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    ' Runs a T-SQL script file into database db, batches split on lines that are just GO.
    Function RunScript(db As String, file As String) As Integer
        Dim s As New Session(Nothing) With {.Db = db}
        Dim batch As New Text.StringBuilder, n = 0
        Dim lines = IO.File.ReadAllText(file).Replace(vbCrLf, vbLf).Split(ChrW(10))
        For k = 0 To lines.Length
            If k = lines.Length OrElse lines(k).Trim().Equals("GO", StringComparison.OrdinalIgnoreCase) Then
                If batch.ToString().Trim() <> "" Then
                    n += 1
                    s.Execute(batch.ToString(), Nothing, False)
                    If s.Errors.Count > 0 Then
                        Console.Error.WriteLine(file & ": batch " & n & " (before line " & (k + 1) & "): " & s.Errors(0))
                        s.CloseDb() : Return 1
                    End If
                End If
                batch.Clear()
            Else
                batch.Append(lines(k)).Append(vbLf)
            End If
        Next
        s.CloseDb()
        Console.WriteLine(file & ": " & n & " batches into " & db)
        Return 0
    End Function
End Module
