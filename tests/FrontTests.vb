Imports Xunit
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>Front pages I through the started forum: one test a job of a visitor or member, then the rules they rest on.</summary>
Public Class FrontTests
    ''' <summary>
    ''' Password given to every member registered through Reg, so Browser.Member(Name, Pw) and
    ''' SignIn can sign those members in later.
    ''' </summary>
    Private Const Pw As String = "pw1234"

    ''' <summary>
    ''' Prefix plus the first 8 hex digits of a new GUID, so names, titles and boards made in one
    ''' run do not collide with rows already in the shared database.
    ''' </summary>
    Private Shared Function Unique(Optional Prefix As String = "f") As String
        Return Prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>The ErrNum of the error page the last request ended on (0: none).</summary>
    Private Shared Function ErrOf(B As Browser) As Integer
        ' The pattern is anchored with $, so only a final URL ending in the number counts. Any
        ' other URL gives 0, which the tests read as "no error page".
        Dim m = Regex.Match(B.LastUrl, "_Error\.aspx\?ErrNum=(\d+)$")
        Return If(m.Success, CInt(m.Groups(1).Value), 0)
    End Function

    Private Shared Function ErrGet(B As Browser, Path As String) As Integer
        B.GetPage(Path)
        Return ErrOf(B)
    End Function

    ''' <summary>
    ''' Concatenates F and Over and keys a dictionary by name, so a name given in Over replaces the
    ''' value from F and each name is sent once. For example, {"Email","a"} merged with
    ''' {"Email","b"} sends Email=b. An odd trailing element has no partner and is dropped by the
    ''' loop bound.
    ''' </summary>
    Private Shared Function Merge(F As IEnumerable(Of String), Over() As String) As String()
        Dim D As New Dictionary(Of String, String), A = F.Concat(Over).ToArray()
        For i = 0 To A.Length - 2 Step 2
            D(A(i)) = A(i + 1)
        Next
        Return D.SelectMany(Function(p) {p.Key, p.Value}).ToArray()
    End Function

    ''' <summary>The text and hidden inputs of Html (no __ fields), Over (name, value, ...) replacing or added.</summary>
    Private Shared Function Inputs(Html As String, ParamArray Over() As String) As String()
        Dim F As New List(Of String)
        ' The tag match is case-insensitive. The name and value attributes must be quoted for the
        ' regexes to find them.
        For Each m As Match In Regex.Matches(Html, "<input[^>]*>", RegexOptions.IgnoreCase)
            Dim N = Regex.Match(m.Value, "name=['""]([^'""]*)['""]").Groups(1).Value
            ' Names starting with __ are left out, because PostBack is handed the page Html
            ' separately. Submit, radio, checkbox and password inputs are skipped, so buttons and
            ' choices are sent only when Over names them.
            If N = "" OrElse N.StartsWith("__") OrElse Regex.IsMatch(m.Value, "type=['""]?(submit|radio|checkbox|password)", RegexOptions.IgnoreCase) Then Continue For
            ' Values are HTML-decoded, so a stored value such as one with an apostrophe is posted
            ' back as typed, not as its entity.
            F.AddRange({N, WebUtility.HtmlDecode(Regex.Match(m.Value, "value=['""]([^'""]*)['""]").Groups(1).Value)})
        Next
        Return Merge(F, Over)
    End Function

    Private Shared Function Reg(B As Browser, Name As String, ParamArray Over() As String) As String
        ' Default registration form, with any field overridable through Over via Merge, as the
        ' refusal tests do. Month 2 and day 3 are what UserInfo later shows as 1990-2-3.
        Return B.Post("Register.aspx?Action=Save", Merge({"UserName", Name, "Password", Pw, "ChkPassword", Pw, "Email", "m@example.com", "Question", "q1", "Answer", "a1",
            "Sex", "男", "Year", "1980", "Month", "2", "Day", "3", "face", "Images/Face/1.gif", "width", "32", "height", "32"}, Over))
    End Function

    ''' <summary>A member registered through Register.aspx, in the browser the page signed in; Name is set to the new name.</summary>
    Private Shared Function NewMember(ByRef Name As String, ParamArray Over() As String) As Browser
        Dim B As New Browser()
        ' A Name passed in is kept (UserList chooses its own names). Nothing gets a fresh unique
        ' one, which the caller sees through ByRef.
        Name = If(Name, Unique())
        ' Fails the calling test at once if the page did not report success, so later steps never
        ' run against a member that does not exist.
        Assert.Contains("恭喜您注册成功", Reg(B, Name, Over))
        Return B
    End Function

    Private Shared Function TestMember() As Browser
        ' Seeded member, used as a second signed-in visitor and as the already-taken name "test".
        Return Browser.Member("test", "test888")
    End Function

    Private Shared Function IdOf(B As Browser) As String
        ' Reads the member number out of the BBS cookie the site set. AdminEdit needs it because
        ' Admin_UserEdit is addressed by UserID.
        Return Regex.Match(B.Cookies.GetCookies(New Uri(Browser.Base))("BBS").Value, "UserID=(\d+)").Groups(1).Value
    End Function

    Private Shared Function SignedIn(B As Browser, Name As String) As Boolean
        ' Config.aspx shows "<name> 的资料" to the member it belongs to, so finding it tells whether
        ' B is signed in as Name.
        Return B.GetPage("Config.aspx").Contains(">" & Name & " 的资料</th>")
    End Function

    ''' <summary>Saves member Id through the admin page Admin_UserEdit with the fields Over.</summary>
    Private Shared Sub AdminEdit(Id As String, ParamArray Over() As String)
        ' Fetches the edit page first, so its current inputs are posted back unchanged except for
        ' Over. The Submit1 pair goes last and so wins in Merge.
        Dim A = Browser.Admin(), P = "Admin_UserEdit.aspx?UserID=" & Id, Html = A.GetPage(P)
        Assert.Contains("用户信息修改成功", A.PostBack(P, Html, Inputs(Html, Over.Concat({"Submit1", "保存修改"}).ToArray())))
    End Sub

    ''' <summary>Signs in through Login.aspx as a person would, reading the validation image with tesseract (again when misread).</summary>
    Private Shared Function SignIn(B As Browser, Name As String, Password As String) As String
        ' OCR can misread the image. ErrNum 69 is what a wrong code gives, so only that outcome
        ' retries, up to four times. Success or a refused password returns its page at once.
        For Attempt = 1 To 4
            ' Each attempt fetches a new image into a temp file, which is deleted once tesseract
            ' has read it.
            Dim Png = IO.Path.GetTempFileName(), Code As String
            IO.File.WriteAllBytes(Png, B.GetBytes("Image.aspx"))
            ' --psm 7 reads the image as a single line, and the whitelist limits output to digits.
            ' Standard output is read to the end before WaitForExit.
            Using P = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("tesseract", Png & " stdout --psm 7 -c tessedit_char_whitelist=0123456789") With {.RedirectStandardOutput = True})
                Code = P.StandardOutput.ReadToEnd().Trim()
                P.WaitForExit()
            End Using
            IO.File.Delete(Png)
            ' CookieDate 30 is what the sign-in test checks as a cookie expiry more than 29 days
            ' ahead.
            Dim Html = B.Post("Login.aspx?Action=Chk", "UserName", Name, "Password", Password, "ValidateCode", Code, "CookieDate", "30", "IsHidden", "0")
            If ErrOf(B) <> 69 Then Return Html
        Next
        Throw New Xunit.Sdk.XunitException("validation image misread four times")
    End Function

    Private Shared Function OnlineList() As String
        ' Uses a fresh visitor browser. Pages starts at 1 so the first page is always fetched;
        ' each response's pageCount then decides how many more are read.
        Dim O As New Browser(), All = "", P = 0, Pages = 1
        Do While P < Pages
            P += 1
            Dim Js = O.GetPage("Online.aspx?Action=3&Page=" & P)
            ' Action=3 answers with script, so pageCount and the showonlist argument are cut out
            ' of it, and the list text of every page is joined.
            Pages = CInt(Regex.Match(Js, "pageCount=(\d+);").Groups(1).Value)
            All &= Regex.Match(Js, "showonlist\('(.*)'\);").Groups(1).Value
        Loop
        Return All
    End Function

    Private Shared Sub Post(B As Browser, BoardID As Integer, Title As String)
        ' Posts a topic with body "text". The response is not checked; callers look for the title
        ' afterwards.
        B.Post("SavePost.aspx?Action=New&BoardID=" & BoardID, "Title", Title, "Content", "text")
    End Sub

    Private Shared Function Cell(Html As String, Label As String) As String
        ' Finds a label cell followed directly by a value cell with no markup, returning that text
        ' or "" when absent. Label goes into the pattern unescaped.
        Return Regex.Match(Html, "<td[^>]*>" & Label & "</td><td[^>]*>([^<]*)</td>").Groups(1).Value
    End Function

    <Fact>
    Public Sub Home_BoardsWithCountsAndLastPost_Totals_Links_Online_HeaderByVisitor()
        ' Setup: a new board under category 1, a new member posting its only topic, and a link
        ' whose name has an apostrophe, so the home page must show all three.
        Dim A = Browser.Admin(), Board = Unique("版"), Name As String = Nothing, Title = Unique("题")
        Assert.Contains("论坛添加成功", A.PostBack("Admin_BoardAdd.aspx", A.GetPage("Admin_BoardAdd.aspx"), "ParentID", "1", "BoardName", Board,
                                               "Introduce", "说明", "Manager", "", "BoardImg", "", "Button1", "添加论坛"))
        ' The board's ID is the first BoardID after its name on the admin list. Singleline lets
        ' .*? cross lines, and the lazy match stops at the nearest one.
        Dim Id = CInt(Regex.Match(A.GetPage("Admin_Board.aspx"), Board & "</span>.*?BoardID=(\d+)", RegexOptions.Singleline).Groups(1).Value)
        Dim M = NewMember(Name), Link = Unique("Tom's ")
        Post(M, Id, Title)
        A.PostBack("Admin_Link.aspx?Action=Add", A.GetPage("Admin_Link.aspx?Action=Add"), "LinkName", Link, "LinkURL", "http://x.cn/", "Logo", "l.gif", "Introduce", "i", "Submit1", "添加")
        Dim Html = New Browser().GetPage("Index.aspx")
        Assert.Contains("欢迎您，游客！", Html)
        Assert.Contains(">综合讨论区</th>", Html)
        ' With one topic and one post in the new board, the two count cells after the description
        ' must both read 1, followed by the topic title and its author.
        Assert.Matches("(?s)BoardID=" & Id & """><b>" & Board & "</b></a><br>说明.*?>1</td>.*?>1</td>.*?>" & Title & "</a><br>\s*作者：<a[^>]*>" & Name & "</a>", Html)
        ' ([3-9]|\d\d+) accepts any member total from 3 up. The newest member shown must be the
        ' one just registered.
        Assert.Matches("主题：[1-9]\d*　贴子：[1-9]\d*　会员：([3-9]|\d\d+)　欢迎新会员：<a[^>]*>" & Name & "<", Html)
        Assert.Contains("<a href=""Index.aspx"" target=""_blank""><img height=31 src=""Images/logo.gif""", Html)
        ' HtmlEncode turns the apostrophe into an entity, so this checks that the link name is
        ' encoded inside the Title attribute, which ends at a CRLF.
        Assert.Contains("Title='网站:" & WebUtility.HtmlEncode(Link) & vbCrLf, Html)
        Assert.Matches("目前论坛共有 [1-9]\d* 人在线", Html)
        ' The registering browser is signed in, so the greeting names the member with its grade
        ' instead of greeting a visitor.
        Html = M.GetPage("Index.aspx")
        Assert.Contains("欢迎您，<a href=""UserInfo.aspx?UserName=" & Name & """><b>" & Name & "</b></a>（新手上路）", Html)
        Assert.Contains("Login.aspx?Action=out", Html)
    End Sub

    <Fact>
    Public Sub Statistics_TotalsShares_BusiestBoard_TopTopics_Staff_TenDayChart()
        Dim Name As String = Nothing, Html = ""
        Dim M = NewMember(Name)
        Post(M, 2, Unique("题"))
        ' Class 3 puts the member in the staff list after the 版主 header, checked further down.
        AdminEdit(IdOf(M), "ClassID", "3")
        Dim A = Browser.Admin() ' figures and staff lists are kept up to 500 s: setting the default template again clears the caches
        Assert.Contains("成功设置模认模版", A.PostBack("Admin_Template.aspx", A.GetPage("Admin_Template.aspx"), "Default_ID", "1", "Submit3", "设为默认"))
        Html = New Browser().GetPage("Default.aspx")

        Dim Total = CInt(Cell(Html, "会员总数")), Posters = CInt(Cell(Html, "发帖会员"))
        Assert.True(Total >= 3 And Posters >= 1 And CInt(Cell(Html, "主题总数")) >= 1)
        Assert.Equal(Total - Posters, CInt(Cell(Html, "未发帖会员")))
        ' Share of posting members, to two decimals: 3 posters out of 12 members gives 25.00%.
        Assert.Equal((Posters / Total * 100).ToString("0.00") & "%", Cell(Html, "发帖会员占总数"))
        Assert.Matches("^\d+\.\d\d$", Cell(Html, "平均回复次数"))
        Assert.Matches("最热门的论坛</td><td[^>]*><a href=""BBSList.aspx\?BoardID=\d+"">[^<]+</a>（主题：[1-9]", Html)
        ' Exactly two rows whose label ends in 的主题, each linking to a topic.
        Assert.Equal(2, Regex.Matches(Html, "的主题</td><td[^>]*><a href=""BBSDisp.aspx\?BoardID=\d+&ID=\d+"">[^<]+</a>").Count)
        Dim Mods = Html.IndexOf(">版主</th>")
        ' admin must appear after the administrators header and before the moderators header.
        Assert.InRange(Html.IndexOf(">admin</a>"), Html.IndexOf(">管理员</th>"), Mods)
        Assert.True(Html.IndexOf(">" & Name & "</a>", Mods) > Mods)
        ' Each chart row holds a date such as 5月7日, then after the bar a count. Singleline lets a
        ' row span lines.
        Dim Days = Regex.Matches(Html, "ReplyDay\d""><td width=""160"">(\d+月\d+日)&nbsp;.*?&nbsp;(\d+)</td>", RegexOptions.Singleline)
        Assert.Equal(10, Days.Count)
        ' Newest day first: row 0 is today and row 9 is nine days back, both in M月d日 without
        ' leading zeros. Today's count includes the topic posted above.
        Assert.Equal(Today.ToString("M月d日"), Days(0).Groups(1).Value)
        Assert.Equal(Today.AddDays(-9).ToString("M月d日"), Days(9).Groups(1).Value)
        Assert.True(CInt(Days(0).Groups(2).Value) >= 1)
    End Sub

    <Fact>
    Public Sub SignIn_ImageCodeSignsInWithCookie_SignOutClearsCookieAndOnlineEntry()
        Dim Name As String = Nothing, B As New Browser()
        NewMember(Name)
        ' SignIn retries misread codes, so this page is the outcome of a correctly read code.
        Assert.Contains("<b>" & Name & "</b>，登录成功", SignIn(B, Name, Pw))
        Dim C = B.Cookies.GetCookies(New Uri(Browser.Base))("BBS")
        ' The & after the name keeps a longer name that starts with Name from matching. The expiry
        ' comes from CookieDate 30.
        Assert.True(C.Value.Contains("UserName=" & Name & "&") And C.Expires > Now.AddDays(29))
        Assert.Contains("<b>" & Name & "</b></a>（新手上路）", B.GetPage("Index.aspx"))
        ' Online entries separate fields with ^&%&, so Name followed by the separator matches this
        ' member's entry only.
        Assert.Contains(Name & "^&%&", OnlineList())
        Assert.Contains("您已经退出论坛", B.GetPage("Login.aspx?Action=out"))
        ' After signing out, the BBS cookie is gone from the browser, not just emptied.
        Assert.Null(B.Cookies.GetCookies(New Uri(Browser.Base))("BBS"))
        Assert.DoesNotContain(Name & "^&%&", OnlineList())
        Assert.Contains("欢迎您，游客", B.GetPage("Index.aspx"))
    End Sub

    <Fact>
    Public Sub SignIn_NoCode68_WrongCode69_WrongPasswordFails_LoginScoreOnceADay()
        Dim Name As String = Nothing, B As New Browser(), B2 As New Browser()
        Dim R = NewMember(Name)
        ' Loads the image once so this browser has a code; the three posts below then fail on the
        ' checks alone.
        B.GetBytes("Image.aspx")
        ' Each case is name, code and expected ErrNum: an empty code gives 68, a wrong code 69,
        ' and an empty name 2.
        For Each C In {({Name, "", "68"}), ({Name, "x", "69"}), ({"", "x", "2"})}
            B.Post("Login.aspx?Action=Chk", "UserName", C(0), "Password", Pw, "ValidateCode", C(1))
            Assert.Equal(CInt(C(2)), ErrOf(B))
        Next
        ' Right code but wrong password: the page shows its failure text and sets no cookie.
        Assert.Contains("登录失败：", SignIn(B, Name, "wrong"))
        Assert.Null(B.Cookies.GetCookies(New Uri(Browser.Base))("BBS"))
        Dim Charm = Function(X As Browser) Cell(X.GetPage("Config.aspx"), "魅力")
        ' Registering signs the member in without adding charm, so it starts at 0.
        Assert.Equal("0", Charm(R))
        ' Moving the last sign-in to yesterday makes the next one the first of a day, which is the
        ' case that earns the daily score.
        AdminEdit(IdOf(R), "LastLoginTime", Now.AddDays(-1).ToString("yyyy-MM-dd HH:mm:ss"))
        SignIn(B, Name, Pw)
        Assert.Equal("2", Charm(B)) ' site_LoginScore of the seed
        ' A second sign-in the same day, from another browser, adds nothing: charm stays 2.
        SignIn(B2, Name, Pw)
        Assert.Equal("2", Charm(B2))
    End Sub

    <Fact>
    Public Sub Register_SavesTheForm_SignsIn_WelcomeMessageInInbox()
        ' The form posts to the same URL Reg uses, so Reg sends what a visitor's submit would.
        Assert.Contains("<form name=""RegForm"" method=""post"" action=""Register.aspx?Action=Save"">", New Browser().GetPage("Register.aspx"))
        Dim Name As String = Nothing
        Dim B = NewMember(Name)
        Assert.True(SignedIn(B, Name))
        ' A fresh sign-in with the chosen password works, so the password was stored as given.
        Assert.True(SignedIn(Browser.Member(Name, Pw), Name))
        ' (</b>)? lets the welcome message be either bold or not.
        Assert.Matches("欢迎您加入ObvoTor论坛！(</b>)?</a></td><td><a[^>]*>系统公告", B.GetPage("Message.aspx?Action=Inbox"))
    End Sub

    <Fact>
    Public Sub Register_RefusesWhatThePageChecks_TakenName35()
        Dim B As New Browser(), Refused = Unique()
        ' Posts a registration with the given name and overrides, and returns the ErrNum it ended
        ' on.
        Dim Err = Function(Name As String, Over As String()) As Integer
                      Reg(B, Name, Over)
                      Return ErrOf(B)
                  End Function
        ' 13 Latin letters is one more than the 12 the page allows.
        Assert.Equal(29, Err("abcdefghijklm", {}))
        ' A quote, an angle bracket, an admin-like name in mixed case and a reserved name are each
        ' refused with 28.
        For Each Bad In {"a'b", "x<y", "xAdMiNx", "系统公告"}
            Assert.Equal(28, Err(Bad, {}))
        Next
        Assert.Equal(61, Err(Unique(), {"Answer", ""}))
        Assert.Equal(30, Err(Unique(), {"Email", "a@b.c"}))
        ' Refused is kept so the end of the test can prove that a refused registration stored
        ' nothing.
        Assert.Equal(31, Err(Refused, {"ChkPassword", "other"}))
        ' A custom face with width 121 is refused with 33; a URL that is not http is refused with
        ' 34.
        Assert.Equal(33, Err(Unique(), {"UserFace", "http://x.cn/a.gif", "width", "121"}))
        Assert.Equal(34, Err(Unique(), {"UserFace", "ftp://x.cn/a.gif"}))
        Assert.Equal(35, Err("test", {}))
        ' Posting through PostFrom with a foreign referer value, or with Nothing, gives 4.
        For Each Referer In {"http://elsewhere.example/", Nothing}
            B.PostFrom(Referer, "Register.aspx?Action=Save", "UserName", Unique(), "Password", Pw, "ChkPassword", Pw, "Email", "m@x.cn", "Question", "q", "Answer", "a")
            Assert.Equal(4, ErrOf(B))
        Next
        ' 36 for this name shows the mismatched-password attempt left no member behind.
        Assert.Equal(36, ErrGet(TestMember(), "UserInfo.aspx?UserName=" & Refused))
        ' 中 counts 2 and the unique suffix "f" plus 8 hex digits counts 9, so the name totals 11.
        Assert.Contains("恭喜您注册成功", Reg(New Browser(), "中" & Unique())) ' a Chinese character counts 2 of 12
    End Sub

    <Fact>
    Public Sub Register_ClosedInSiteSettings_PageSaysSoAndSavesNothing()
        Dim Name = Unique(), B As New Browser()
        ' Closes registration by writing 0 straight into the site setting. Finally writes 1 back
        ' even if an assertion fails, so other tests can still register.
        Browser.RunSql("UPDATE [SiteInfo] SET [InfoValue] = N'0' WHERE [InfoName] = N'site_regclose'")
        Try
            Assert.Contains("网站暂停用户注册", B.GetPage("Register.aspx"))
            Assert.Contains("网站暂停用户注册", Reg(B, Name))
        Finally
            Browser.RunSql("UPDATE [SiteInfo] SET [InfoValue] = N'1' WHERE [InfoName] = N'site_regclose'")
        End Try
        ' The refused post created no member.
        Assert.Equal(36, ErrGet(TestMember(), "UserInfo.aspx?UserName=" & Name))
        ' With the setting restored, the form is shown again.
        Assert.Contains("name=""UserName""", B.GetPage("Register.aspx"))
    End Sub

    <Fact>
    Public Sub ErrorPage_ShowsTheMessageOfEveryNumber()
        Dim B As New Browser(), Seen As New HashSet(Of String)
        ' Reads the message text just before the back link; gives "" when the pattern is missing.
        Dim Msg = Function(N As String) Regex.Match(B.GetPage("_Error.aspx?ErrNum=" & N), "<tr><td>([^<]+)<br><br><a href='javascript:history.back").Groups(1).Value
        For N = 1 To 70
            ' HashSet.Add returns False on a repeat, so each of 1 to 70 must have its own message.
            Assert.True(Seen.Add(Msg(CStr(N))), "ErrNum=" & N)
        Next
        ' No message was empty, and none was the fallback text.
        Assert.DoesNotContain("", Seen)
        Assert.DoesNotContain("错误，请与管理员联系。", Seen)
        Assert.Equal("请输入验证码！", Msg("68"))
        ' A number outside 1 to 70 gives the fallback message, and a non-number gives message 1.
        Assert.Equal("错误，请与管理员联系。", Msg("99"))
        Assert.Equal(Msg("1"), Msg("x"))
        Assert.Contains("<title>错误提示 - ObvoTor论坛</title>", B.GetPage("_Error.aspx?ErrNum=9"))
    End Sub

    <Fact>
    Public Sub Help_ShowsTheQuestionsWithLinks()
        Dim Html = New Browser().GetPage("FAQ.aspx")
        Assert.Contains("<title>论坛帮助 - ObvoTor论坛</title>", Html)
        ' Singleline lets the registration question and the GetPass link sit on different lines.
        Assert.Matches("(?s)<b>怎样注册？</b>.*<a href=""GetPass.aspx"">", Html)

    End Sub

    <Fact>
    Public Sub JumpBoard_WritesASelectOfEveryCategoryAndBoard()
        ' Expected options are built from what the home page shows, so the check follows whatever
        ' boards exist.
        Dim B As New Browser(), Index = B.GetPage("Index.aspx"), Js = B.GetPage("JumpBoard.aspx")
        ' The whole output is one document.write call. Quotes inside it are written as \' because
        ' the markup sits in a single-quoted script string.
        Assert.StartsWith("document.write('<select name=JumpBoard OnChange=\'javascript:location.href=this.value;\'>", Js)
        Assert.EndsWith("</select>')", Js.Trim())
        ' Each category header becomes a "#" option marked ╋, and each board becomes an option by
        ' BoardID marked with two spaces and ├.
        Dim Cats = Regex.Matches(Index, "<th colspan=""5"" align=""left"">([^<]+)</th>").Select(Function(m) "<option value=\'#\'>╋" & m.Groups(1).Value & "<")
        Dim Boards = Regex.Matches(Index, "BoardID=(\d+)""><b>([^<]+)</b>").Select(Function(m) "BoardID=" & m.Groups(1).Value & "\'>&nbsp;&nbsp;├" & m.Groups(2).Value & "<")
        ' Without this guard, an empty home page would let Assert.All pass with nothing checked.
        Assert.True(Cats.Any() And Boards.Any())
        Assert.All(Cats.Concat(Boards), Sub(Opt) Assert.Contains(Opt, Js))
    End Sub

    <Fact>
    Public Sub Online_ListsVisitorsWithWhereTheyAre_NewRecordKept()
        Dim Name As String = Nothing, O As New Browser()
        ' The new member opens the help page, so the online list records that as its place.
        NewMember(Name).GetPage("FAQ.aspx")
        Dim Html = O.GetPage("Online.aspx?Action=1")
        Assert.Contains("<script language=""javascript"" src=""Images/Online.js""></script>", Html)
        Assert.Contains("reshow(0);", Html)
        ' Fields of the entry in order, joined by ^&%&: name, an empty field, name again, 0, the
        ' help page title, its path, and 4.
        Assert.Contains(Name & "^&%&^&%&" & Name & "^&%&0^&%&论坛帮助^&%&/FAQ.aspx^&%&4^&%&", OnlineList())
        ' Action=3 answers with the list script only, Action=1 with the page that draws it by
        ' reshow, and the bare page with neither.
        Assert.DoesNotContain("reshow(", O.GetPage("Online.aspx?Action=3"))
        Assert.DoesNotContain("showonlist(", O.GetPage("Online.aspx"))
        ' the record in the page footer: more visitors than it come, then the list is opened
        Dim Record = Function() CInt(Regex.Match(New Browser().GetPage("FAQ.aspx"), "在线纪录：(\d+) 人").Groups(1).Value)
        ' Count reads the online total from the Action=1 page of the visitor browser.
        Dim Count = Function() CInt(Regex.Match(O.GetPage("Online.aspx?Action=1"), "Count=(\d+);").Groups(1).Value)
        Dim Before = Record()
        ' Parallel.For runs from the current count up to Before inclusive, so Before + 1 - Count
        ' new visitors open the help page. With a record of 5 and 3 online, 3 visitors join and 6
        ' are online, one above the record.
        Threading.Tasks.Parallel.For(Count(), Before + 1, Sub(i) Call New Browser().GetPage("FAQ.aspx"))
        Dim Now_ = Count()
        ' The footer record must then be at least the new count, so a count above the old record
        ' replaced it.
        Assert.True(Now_ > Before And Record() >= Now_)
    End Sub

    <Fact>
    Public Sub UserInfo_ShowsAMembersFigures_Unknown36_Guest9()
        Dim Name As String = Nothing, City = Unique("O'城"), B = TestMember()
        ' Overrides differ from Reg's defaults (sex, year, email), so the page must show this
        ' member's own values. City carries an apostrophe to check it is stored and shown as
        ' typed.
        NewMember(Name, "From", City, "Email", "i@x.cn", "OICQ", "12345", "Homepage", "x.cn/x", "Sex", "女", "Year", "1990")
        Dim Html = B.GetPage("UserInfo.aspx?UserName=" & Name)
        ' Label and value pairs. The birthday month and day come from Reg's defaults; a new member
        ' shows 0 points, 0 posts and 1 sign-in.
        Dim Want = {"用户名", Name, "性别", "女", "生日", "1990-2-3", "来自", City, "QQ", "12345", "等级", "新手上路", "积分", "0", "帖子", "0（平均每日发帖 0.00）", "登陆次数", "1"}
        For i = 0 To Want.Length - 1 Step 2
            Assert.Equal(Want(i + 1), Cell(Html, Want(i)))
        Next
        Assert.Contains("<a href=""mailto:i@x.cn"">", Html)
        Assert.Contains("<a href=""http://x.cn/x"" target=""_blank"">", Html)
        Assert.Equal(36, ErrGet(B, "UserInfo.aspx?UserName=" & Unique()))
        ' An empty name gives 1, an unknown one 36, and a visitor gets 9 even for an existing
        ' name.
        Assert.Equal(1, ErrGet(B, "UserInfo.aspx?UserName="))
        Assert.Equal(9, ErrGet(New Browser(), "UserInfo.aspx?UserName=" & Name))
    End Sub

    <Fact>
    Public Sub UserList_EachSortOrder_Keyword_Paging()
        ' 21 names K00 to K20. The two-digit suffix makes name order the same as registration
        ' order.
        Dim K = Unique("k"), All = Enumerable.Range(0, 21).Select(Function(i) K & i.ToString("00")).ToList(), B = TestMember()
        For i = 0 To 20
            ' Indexes 0, 3, ..., 18 are female, 7 of 21. Any 20 of them hold at least 6 of each
            ' sex.
            NewMember(All(i), "Sex", If(i Mod 3 = 0, "女", "男"))
        Next
        ' Every query keeps the keyword, so only this test's 21 members are listed.
        Dim Page = Function(Q As String) B.GetPage("UserList.aspx?Keyword=" & K & Q)
        Dim Names = Function(Q As String) Regex.Matches(Page(Q), "<tr><td><a href=""UserInfo.aspx\?UserName=([^""]+)""").Select(Function(m) m.Groups(1).Value)
        ' 20 a page: page 1 holds K00 to K19, and page 2 only K20.
        Assert.Equal(All.Take(20), Names(""))
        Assert.Equal({K & "20"}, Names("&Page=2"))
        Assert.Contains("共 <b>21</b> 条记录", Page(""))
        ' Page links carry the chosen order and keyword forward.
        Assert.Contains("<a href=""?Page=2&amp;Order=UserName&amp;Keyword=" & K & """>2</a>", Page("&Order=UserName"))
        Assert.Equal(All.Take(20), Names("&Order=UserName"))
        ' Newest registration first: K20 down to K01.
        Assert.Equal(Enumerable.Reverse(All).Take(20), Names("&Order=RegistTime"))
        Dim Sexes = Regex.Matches(Page("&Order=Sex"), "<td align=""center"">(男|女)</td>").Select(Function(m) m.Groups(1).Value).ToList()
        Assert.Equal(20, Sexes.Count)
        ' Sorted by sex, the page holds one run of each, so exactly one row differs from the row
        ' before it.
        Assert.Single(Sexes.Where(Function(s, i) i > 0 AndAlso s <> Sexes(i - 1)))
        ' Each of these two orders still fills a page of 20.
        Assert.Equal(40, Names("&Order=Remark").Concat(Names("&Order=GradeID")).Count)
        ' Appending x gives a keyword no member has.
        Assert.Empty(Names("x"))
    End Sub

    <Fact>
    Public Sub UserList_Guest9_ClassWithoutTheRight27()
        Assert.Equal(9, ErrGet(New Browser(), "UserList.aspx"))
        Dim A = Browser.Admin(), Cls = Unique("组"), Html = A.GetPage("Admin_UserClass.aspx"), Name As String = Nothing
        ' Inputs keeps the class form's other values and only turns off viewing member info.
        Assert.Contains("用户组添加成功", A.PostBack("Admin_UserClass.aspx", Html, Inputs(Html, "ClassName", Cls, "CanViewUserInfo", "0", "AddUserClass", "添加用户组")))
        ' The new class's ID, taken from the admin list by its unique name.
        Dim ClassID = Regex.Match(A.GetPage("Admin_UserClass.aspx"), Cls & "</span>.*?ClassID=(\d+)", RegexOptions.Singleline).Groups(1).Value
        Dim M = NewMember(Name)
        AdminEdit(IdOf(M), "ClassID", ClassID)
        Try
            Assert.Equal(27, ErrGet(M, "UserList.aspx"))
        Finally
            ' The class is deleted even when the check fails; afterwards the member can list
            ' again, as the last line checks.
            A.GetPage("Admin_UserClass.aspx?Action=Del&ClassID=" & ClassID)
        End Try
        Assert.Contains("UserName=" & Name & """", M.GetPage("UserList.aspx?Keyword=" & Name))
    End Sub

    <Fact>
    Public Sub ControlPanel_OwnFigures_LastFiveMessages_OwnRecentTopics()
        Dim Name As String = Nothing, Title = Unique("题"), S = TestMember()
        Dim M = NewMember(Name)
        Post(M, 2, Title)
        ' Six messages, one more than the control panel shows.
        For i = 1 To 6
            S.Post("Message.aspx?Action=SendMessage", "SendTo", Name, "Title", "m" & i & Name, "Content", "c")
        Next
        Dim Html = M.GetPage("Config.aspx")
        Assert.Contains(">" & Name & " 的资料</th>", Html)
        ' StartsWith, since these cells may carry more text after the value.
        Dim Want = {"论坛等级", "新手上路", "登陆次数", "1", "主题", "1", "注册日期", Today.ToString("yyyy-MM-dd")}
        For i = 0 To Want.Length - 1 Step 2
            Assert.StartsWith(Want(i + 1), Cell(Html, Want(i)))
        Next
        Dim Titles = Regex.Matches(Html, "Action=View&ID=\d+"">([^<]+)</a></td><td><a href=""UserInfo.aspx\?UserName=test"">").Select(Function(x) x.Groups(1).Value)
        ' Newest first and only five: m6 down to m2, with m1 left out.
        Assert.Equal({6, 5, 4, 3, 2}.Select(Function(i) "m" & i & Name), Titles)
        ' The member's topic in board 2, showing 0 replies.
        Assert.Matches("BBSDisp.aspx\?BoardID=2&ID=\d+"">" & Title & "</a></td><td>0</td>", Html)
        Assert.Equal(9, ErrGet(New Browser(), "Config.aspx"))
    End Sub

    <Fact>
    Public Sub GetPass_NameThenQuestionThenAnswerThenNewPassword()
        Dim Name As String = Nothing, B As New Browser()
        NewMember(Name, "Question", "猫叫什么", "Answer", "咪咪")
        Assert.Contains("action=""GetPass.aspx?action=ChkUserName""", B.GetPage("GetPass.aspx"))
        ' Each step's page carries the fields of the previous one, so Inputs posts them forward,
        ' adding only the answer or the new password.
        Dim Html = B.Post("GetPass.aspx?action=ChkUserName", "UserName", Name)
        Assert.Contains("<td>密码问题</td><td>猫叫什么</td>", Html)
        Html = B.Post("GetPass.aspx?action=ChkAnswer", Inputs(Html, "Answer", "咪咪"))
        Assert.Contains("您的密码已经更改成功", B.Post("GetPass.aspx?action=ChangePass", Inputs(Html, "Password", "np1", "ChkPassword", "np1")))
        ' The new password signs in and the old one no longer does.
        Assert.True(SignedIn(Browser.Member(Name, "np1"), Name))
        Assert.False(SignedIn(Browser.Member(Name, Pw), Name))
    End Sub

    <Fact>
    Public Sub GetPass_Unknown3_WrongAnswer38_PasswordsDiffer31_ForeignForm4()
        Dim Name As String = Nothing, B As New Browser()
        NewMember(Name, "Question", "q", "Answer", "right")
        ' One full set of fields. Each case overrides a single field through Merge, so exactly one
        ' check fails.
        Dim F = {"UserName", Name, "Question", "q", "Answer", "right", "Password", "np", "ChkPassword", "np"}
        ' Cases are step, field, value and ErrNum: an unknown name gives 3, a wrong answer 38 at
        ' both the answer and change steps, and differing passwords 31.
        For Each C In {({"ChkUserName", "UserName", Unique(), "3"}), ({"ChkAnswer", "Answer", "wrong", "38"}), ({"ChangePass", "Answer", "wrong", "38"}), ({"ChangePass", "ChkPassword", "x", "31"})}
            B.Post("GetPass.aspx?action=" & C(0), Merge(F, {C(1), C(2)}))
            Assert.Equal(CInt(C(3)), ErrOf(B))
        Next
        ' An otherwise correct form sent with a foreign referer value gives 4.
        B.PostFrom("http://elsewhere.example/", "GetPass.aspx?action=ChangePass", F)
        Assert.Equal(4, ErrOf(B))
        ' None of the failed posts changed the password.
        Assert.True(SignedIn(Browser.Member(Name, Pw), Name))
    End Sub

    <Fact>
    Public Sub UserModify_FormFromTheRecord_SavesWithOldPassword_NewPasswordResignsCookie()
        Dim Name As String = Nothing, City = Unique("城"), City2 = Unique("O'城")
        Dim M = NewMember(Name, "From", City, "Email", "u@x.cn", "Question", "q7", "OICQ", "777", "Year", "1985")
        ' Wrapping the pairs in & lets Contains check that a name and its value sit next to each
        ' other, for example "&OICQ&777&".
        Dim Html = M.GetPage("UserModify.aspx"), F = "&" & String.Join("&", Inputs(Html)) & "&"
        ' Year, Month and Day are consecutive inputs, filled from registration.
        Assert.All({"&From&" & City & "&", "&Email&u@x.cn&", "&Question&q7&", "&OICQ&777&", "&Year&1985&Month&2&Day&3&"}, Sub(Pair) Assert.Contains(Pair, F))
        ' Sex is a radio, which Inputs skips, so its checked state is read from the HTML.
        Assert.Contains("value=""男"" Checked", Html)
        ' The old password must come with the save, and Newpassword changes the password in the
        ' same post.
        Assert.Contains("您的个人资料已经修改成功", M.Post("UserModify.aspx?action=save", Inputs(Html, "OldPassword", Pw, "Newpassword", "np2", "ChkNewPassword", "np2",
                                                                                   "From", City2, "Sex", "女", "face", "Images/Face/2.gif")))
        Html = M.GetPage("UserModify.aspx")
        Assert.Contains("name=""From"" value=""" & City2 & """", Html)
        Assert.Contains("value=""女"" Checked", Html)
        Assert.Contains("<option value=""Images/Face/2.gif"" selected>", Html)
        ' The browser that saved stays signed in after the change, and a fresh sign-in with np2
        ' works.
        Assert.True(SignedIn(M, Name) And SignedIn(Browser.Member(Name, "np2"), Name))

        Assert.False(SignedIn(Browser.Member(Name, Pw), Name))
    End Sub

    <Fact>
    Public Sub UserModify_NeedsOldPassword37_RequiredFields_Email_SamePasswords_OwnForm()
        Dim Name As String = Nothing
        Dim M = NewMember(Name, "From", "here")
        Dim Html = M.GetPage("UserModify.aspx")
        Dim Err = Function(Over As String()) As Integer
                      ' Each case posts the form with the right old password and From changed,
                      ' plus the overrides that should be refused.
                      M.Post("UserModify.aspx?action=save", Inputs(Html, {"OldPassword", Pw, "From", "gone"}.Concat(Over).ToArray()))
                      Return ErrOf(M)
                  End Function
        Assert.Equal(37, Err({"OldPassword", "wrong"}))
        Assert.Equal(61, Err({"Email", ""}))
        Assert.Equal(30, Err({"Email", "bad@"}))
        Assert.Equal(31, Err({"Newpassword", "a", "ChkNewPassword", "b"}))
        ' Width 0 is refused with 33, like 121 at registration.
        Assert.Equal(33, Err({"UserFace", "http://x.cn/a.gif", "Width", "0"}))
        Assert.Equal(34, Err({"UserFace", "ftp://x.cn/a.gif"}))
        M.PostFrom(
"http://elsewhere.example/", "UserModify.aspx?action=save", Inputs(Html, "OldPassword", Pw, "From", "gone"))
        Assert.Equal(4, ErrOf(M))
        ' From still reads "here", so none of the refused posts saved.
        Assert.Contains("value=""here""", M.GetPage("UserModify.aspx"))
        Assert.Equal(9, ErrGet(New Browser(), "UserModify.aspx"))
    End Sub

    <Fact>
    Public Sub Upload_SavesTheChosenKindUnderYearMonth_WrongExtensionRefused()
        Dim B As New Browser(), Html = B.GetPage("UploadFiles.aspx")
        ' A small GIF kept inline, so the upload and the download can be compared byte for byte.
        Dim Gif = Convert.FromBase64String("R0lGODlhAQABAIAAAAAAAP///yH5BAEAAAAALAAAAAABAAEAAAIBRAA7")
        ' Kind is the DropDownList1 choice; File1 carries the bytes under the given file name.
        Dim Up = Function(Kind As String, File As String) B.PostFile("UploadFiles.aspx", Html, "File1", File, Gif, "DropDownList1", Kind, "bntimgFtp", "上 传")
        ' The reply script inserts [IMG]path[/IMG]. The path is under UploadFiles/year-month with
        ' no leading zero, so month 3 shows as 3.
        Dim Path = Regex.Match(Up("0", "a.gif"), "\+ '\[IMG\](UploadFiles/" & Now.Year & "-" & Now.Month & "/\d+\.gif)\[/IMG\]'</script>").Groups(1).Value
        Assert.NotEqual("", Path)
        ' Fetching the path returns exactly the bytes sent.
        Assert.Equal(Gif, B.GetBytes(Path))
        ' Each kind allows its own extensions: kind 0 refuses .txt, kind 5 wants .zip, and kind 7
        ' takes .txt but refuses .aspx.
        Assert.Contains("请选择.jpg/.gif/.jpeg/.bmp扩展名的文件上传", Up("0", "a.txt"))
        Assert.Contains("请选择.zip扩展名的文件上传", Up("5", "a.rar"))
        Assert.Contains("alert('文件已经上传", Up("5", "a.zip"))
        Assert.Contains("alert('文件已经上传", Up("7", "a.txt"))
        Assert.Contains("不能上传此类文件", Up("7", "a.aspx"))
    End Sub
End Class
