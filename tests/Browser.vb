Imports Xunit
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A visitor of the started forum (http://127.0.0.1:8080/, FORUM_PORT overrides): keeps its cookies,
''' posts forms and ASP.NET postbacks carrying the page's hidden fields.
''' </summary>
Public Class Browser
    ''' <summary>
    ''' FORUM_PORT replaces 8080 when set.
    ''' </summary>
    Public Shared ReadOnly Base As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("FORUM_PORT"), "8080") & "/"
    ''' <summary>
    ''' The handler uses this container, so response cookies and those added by Member travel with
    ''' every request. Tests also read it, as NewMember does for UserID.
    ''' </summary>
    Public ReadOnly Cookies As New CookieContainer()
    Private ReadOnly Client As HttpClient
    ''' <summary>
    ''' LastUrl, LastStatus and LastContentType are set by Send. PostFrom sets only LastUrl, and
    ''' GetBytes sets none of them.
    ''' </summary>
    Public LastUrl As String
    Public LastStatus As HttpStatusCode
    Public LastContentType As String

    Public Sub New()
        ' Redirects are followed, so LastUrl is the final address, such as the admin index after
        ' login.
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies, .AllowAutoRedirect = True})
        Client.Timeout = TimeSpan.FromMinutes(5)
    End Sub

    Private Function Send(ByVal Request As HttpRequestMessage) As String
        ' Every request through Send carries the site's own root as its Referer. PostFrom is the
        ' way to post with another Referer or with none.
        Request.Headers.Referrer = New Uri(Base)
        ' .Result blocks until the reply arrives, which keeps each test strictly in order.
        Dim Response = Client.SendAsync(Request).Result
        ' RequestMessage is the last request after any redirects, so its URI is where the visit
        ' ended.
        LastUrl = Response.RequestMessage.RequestUri.ToString()
        LastStatus = Response.StatusCode
        ' The value is Nothing when the reply has no Content-Type header.
        LastContentType = Response.Content.Headers.ContentType?.ToString()
        Return Response.Content.ReadAsStringAsync().Result
    End Function

    Public Function GetPage(ByVal Path As String) As String
        Return Send(New HttpRequestMessage(HttpMethod.Get, Base & Path))
    End Function

    Public Function GetBytes(ByVal Path As String) As Byte()
        ' Bypasses Send, so there is no Referer and the Last* fields keep their old values.
        Return Client.GetByteArrayAsync(Base & Path).Result
    End Function

    Public Function Post(ByVal Path As String, ParamArray Fields() As String) As String
        Dim Pairs As New List(Of KeyValuePair(Of String, String))
        ' Fields are taken in pairs, and a trailing odd element is ignored. Repeated names stay
        ' separate pairs, which is how two checkbox values are posted.
        For i As Integer = 0 To Fields.Length - 2 Step 2
            Pairs.Add(New KeyValuePair(Of String, String)(Fields(i), Fields(i + 1)))
        Next
        Return Send(New HttpRequestMessage(HttpMethod.Post, Base & Path) With {.Content = New FormUrlEncodedContent(Pairs)})
    End Function

    ''' <summary>Posts the page's server form back: its hidden fields, then the given name/value pairs.</summary>
    Public Function PostBack(ByVal Path As String, ByVal PageHtml As String, ParamArray Fields() As String) As String
        Dim All As New List(Of String)
        ' Only the __ hidden fields, such as view state, are carried. Other hidden inputs must
        ' come in Fields, which Inputs in the tests supplies.
        For Each m As Match In Regex.Matches(PageHtml, "<input[^>]*type=""hidden""[^>]*>", RegexOptions.IgnoreCase)
            Dim Name = Regex.Match(m.Value, "name=""([^""]*)""").Groups(1).Value
            If Name.StartsWith("__") Then
                All.Add(Name)
                All.Add(WebUtility.HtmlDecode(Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value))
            End If
        Next
        ' Fields follow the hidden ones, so a field that repeats a __ name is posted twice rather
        ' than replacing it.
        All.AddRange(Fields)
        Return Post(Path, All.ToArray())
    End Function

    ''' <summary>Signs in to the admin pages as the seeded administrator.</summary>
    Public Shared Function Admin() As Browser
        Dim B As New Browser()
        ' On success the redirects end at Admin_Index.aspx, and the login cookies stay in B.
        B.PostBack("admin_login.aspx", B.GetPage("admin_login.aspx"), "AdminName", "admin", "Password", "admin888", "Submit1", "登录")
        Return B
    End Function

    ''' <summary>A member signed in with the forum's own cookie "BBS" (UserName and the password's MD5).</summary>
    Public Shared Function Member(ByVal Name As String, ByVal Password As String) As Browser
        Dim B As New Browser()
        ' The lowercase hex MD5 of the password's UTF-8 bytes.
        Dim Hash = Convert.ToHexString(System.Security.Cryptography.MD5.HashData(System.Text.Encoding.UTF8.GetBytes(Password))).ToLowerInvariant()
        ' The name is URI-escaped so that non-ASCII names survive inside the cookie value.
        B.Cookies.Add(New Uri(Base), New Cookie("BBS", "UserName=" & Uri.EscapeDataString(Name) & "&Password=" & Hash))
        Return B
    End Function

    ''' <summary>Posts a form with the given Referer (Nothing: none), as from another site or a typed address.</summary>
    Public Function PostFrom(ByVal Referer As String, ByVal Path As String, ParamArray Fields() As String) As String
        Dim Pairs As New List(Of KeyValuePair(Of String, String))
        For i As Integer = 0 To Fields.Length - 2 Step 2
            Pairs.Add(New KeyValuePair(Of String, String)(Fields(i), Fields(i + 1)))
        Next
        Dim Request As New HttpRequestMessage(HttpMethod.Post, Base & Path) With {.Content = New FormUrlEncodedContent(Pairs)}
        ' With Nothing no Referer header is sent at all.
        If Referer IsNot Nothing Then Request.Headers.Referrer = New Uri(Referer)
        Dim Response = Client.SendAsync(Request).Result
        LastUrl = Response.RequestMessage.RequestUri.ToString()
        Return Response.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Posts the page's server form back as multipart/form-data: its hidden fields, the name/value pairs and one file.</summary>
    Public Function PostFile(ByVal Path As String, ByVal PageHtml As String, ByVal FileField As String, ByVal FileName As String, ByVal Data As Byte(), ParamArray Fields() As String) As String
        Dim Form As New MultipartFormDataContent()
        For Each m As Match In Regex.Matches(PageHtml, "<input[^>]*type=""hidden""[^>]*>", RegexOptions.IgnoreCase)
            Dim Name = Regex.Match(m.Value, "name=""([^""]*)""").Groups(1).Value
            ' The __ hidden fields are decoded and sent as text parts, as PostBack does.
            If Name.StartsWith("__") Then Form.Add(New StringContent(WebUtility.HtmlDecode(Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value)), Name)
        Next
        For i As Integer = 0 To Fields.Length - 2 Step 2
            Form.Add(New StringContent(Fields(i + 1)), Fields(i))
        Next
        ' The file goes as a part with FileField as its form name and FileName as its file name.
        Form.Add(New ByteArrayContent(Data), FileField, FileName)
        Return Send(New HttpRequestMessage(HttpMethod.Post, Base & Path) With {.Content = Form})
    End Function

    ''' <summary>Runs T-SQL into the forum's database through the SQL Server stand-in (site settings have no page; back-dated rows).</summary>
    Public Shared Sub RunSql(Sql As String, <Runtime.CompilerServices.CallerFilePath> Optional Src As String = "")
        ' CallerFilePath is this source file's path when it was built, so two directory steps up
        ' from tests/Browser.vb give the folder holding stubs and run.
        Dim Root = IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(Src)), F = IO.Path.GetTempFileName()
        ' The SQL is passed to the tool as a temporary script file.
        IO.File.WriteAllText(F, Sql)
        Using P = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("dotnet", "stubs/SqlServer/bin/Release/net10.0/SqlServer.dll --data run/data --script ObvoTorForum " & F) With {.WorkingDirectory = Root})
            P.WaitForExit()
            ' A non-zero exit code fails the calling test.
            Assert.Equal(0, P.ExitCode)
        End Using
        IO.File.Delete(F)
    End Sub
End Class
