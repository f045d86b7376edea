Imports Xunit
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>Topic lists, posting, moderation, search, votes, favourites and messages: a test a job, then the rules.</summary>
Public Class PostingTests
    ''' <summary>
    ''' Prefix plus 8 hex digits of a new GUID, unique enough for names and titles across runs.
    ''' </summary>
    Private Shared Function Unique(Prefix As String) As String
        Return Prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Private Shared Function Rx(S As String, Pattern As String) As String
        ' Singleline lets . cross lines. Gives "" when nothing matches, which callers treat as
        ' "not found".
        Return Regex.Match(S, Pattern, RegexOptions.Singleline).Groups(1).Value
    End Function

    ''' <summary>The error number the last request ended on (_Error.aspx?ErrNum=n), else 0.</summary>
    Private Shared Function Err(B As Browser) As Integer
        ' Val turns "" into 0, so a request that did not end on the error page reads as 0.
        Return Val(Rx(B.LastUrl, "_Error\.aspx\?ErrNum=(\d+)"))
    End Function

    ''' <summary>Html contains every part; a part starting with "!" must be absent.</summary>
    Private Shared Function Has(Html As String, ParamArray Parts() As String) As Boolean
        ' Has(html, "a", "!b") is true when html contains a and does not contain b.
        Return Parts.All(Function(P) If(P.StartsWith("!"), Not Html.Contains(P.Substring(1)), Html.Contains(P)))
    End Function

    Private Shared Function AdminMember() As Browser
        Return Browser.Member("admin", "admin888")
    End Function

    ''' <summary>A member registered through Register.aspx, signed in by the cookie it gives.</summary>
    Private Shared Function NewMember() As (B As Browser, Name As String, ID As String)
        Dim Name = Unique("m"), B As New Browser()
        ' Each member gets its own Email built from the unique name; the face fields are sent
        ' empty.
        B.Post("Register.aspx?Action=Save", "UserName", Name, "Password", "pw1234", "ChkPassword", "pw1234", "Email", Name & "@x.org",
               "Question", "q", "Answer", "a", "Sex", "男", "face", "", "UserFace", "", "width", "32", "height", "32")
        ' The member's ID comes from the BBS cookie registration sets. An empty ID means the
        ' member was not signed in.
        Dim Id = Rx(B.Cookies.GetCookies(New Uri(Browser.Base))("BBS")?.Value, "UserID=(\d+)")
        ' LastUrl is the failure message, so an error page number shows in the output.
        Assert.True(Err(B) = 0 AndAlso Id <> "", B.LastUrl)
        Return (B, Name, Id)
    End Function

    ''' <summary>Name/value pairs of the text and hidden inputs in Html (no __ fields), Extra pairs replacing or added.</summary>
    Private Shared Function Inputs(Html As String, ParamArray Extra() As String) As String()
        Dim P As New List(Of String)
        ' The match is case-sensitive here, so an input tag written in upper case is not picked
        ' up.
        For Each m As Match In Regex.Matches(Html, "<input[^>]*>")
            Dim Name = Rx(m.Value, "name=['""]([^'""]*)")
            ' Button and reset inputs are skipped too, besides the kinds whose value should not be
            ' posted back.
            If Name = "" OrElse Name.StartsWith("__") OrElse Regex.IsMatch(m.Value, "type=['""]?(submit|radio|checkbox|password|button|reset)") Then Continue For
            P.AddRange({Name, WebUtility.HtmlDecode(Rx(m.Value, "value=['""]([^'""]*)"))})
        Next
        For i = 0 To Extra.Length - 2 Step 2
            ' IndexOf finds the first element equal to the name. Only an even index is a name:
            ' with {"x","B","B","y"} and Extra {"B","z"}, the first B is at 1, so the pair B,z is
            ' added at the end.
            Dim k = P.IndexOf(Extra(i))
            If k >= 0 AndAlso k Mod 2 = 0 Then P(k + 1) = Extra(i + 1) Else P.AddRange({Extra(i), Extra(i + 1)})
        Next
        Return P.ToArray()
    End Function

    Private Shared Function Save(B As Browser, Action As String, Board As Integer, ParamArray F() As String) As String
        Return B.Post("SavePost.aspx?Action=" & Action & "&BoardID=" & Board, F)
    End Function

    ''' <summary>
    ''' Board 2 is the default board for these tests.
    ''' </summary>
    Private Shared Function List(B As Browser, Optional Board As Integer = 2, Optional Q As String = "") As String
        Return B.GetPage("BBSList.aspx?BoardID=" & Board & Q)
    End Function

    ''' <summary>Posts a topic (a poll when Vote is given) and returns its ID as the topic list links it.</summary>
    Private Shared Function NewTopic(B As Browser, Title As String, Optional Board As Integer = 2, Optional Content As String = "text", Optional Vote As String = "", Optional VoteType As String = "0") As Integer
        ' The Vote action is used when option lines are given. The vote and VoteType fields are
        ' sent either way.
        Save(B, If(Vote = "", "New", "Vote"), Board, "Title", Title, "Content", Content, "vote", Vote, "VoteType", VoteType)
        ' The list shows the title with <, > and " as entities, so it is encoded the same way and
        ' then regex-escaped. Only the first list page is read.
        Dim Id = Rx(List(B, Board), "ID=(\d+)"">" & Regex.Escape(Title.Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")) & "<")
        Assert.True(Id <> "", B.LastUrl)
        Return CInt(Id)
    End Function

    ''' <summary>The ID of the post with this (unique) content, read off the quote that Post.aspx?Action=YReply shows.</summary>
    Private Shared Function PostID(Content As String) As Integer
        ' Scans reply IDs from 30 below the home page's post total (but at least 1) up to 3000
        ' above it.
        Dim A = AdminMember(), Count = CInt(Rx(A.GetPage("Index.aspx"), "贴子：(\d+)"))
        For r = Math.Max(1, Count - 30) To Count + 3000
            ' Every ReplyID is asked for with ID=0 on board 2. A hit needs the encoded content
            ' right before [/QUOTE], so the content must be unique.
            If A.GetPage("Post.aspx?Action=YReply&BoardID=2&ID=0&ReplyID=" & r).Contains(WebUtility.HtmlEncode(Content) & "[/QUOTE]") Then Return r
        Next
        Throw New Exception("no post " & Content)
    End Function

    ''' <summary>Opens TopicSet's confirmation form for Action and posts it back (its inputs, then F).</summary>
    Private Shared Function Manage(B As Browser, Action As String, Board As Integer, ID As Integer, ReplyID As Integer, ParamArray F() As String) As String
        Dim Form = B.GetPage($"TopicSet.aspx?Action={Action}&BoardID={Board}&ID={ID}&ReplyID={ReplyID}")
        ' Takes the first TopicSet form. Its action is HTML-decoded because & is written as &amp;
        ' in the attribute.
        Dim Act = Rx(Form, "<form method=""post"" action=""(TopicSet\.aspx[^""]+)""")
        ' With no such form, as on an error page, the page is returned unposted, and Err reads
        ' that request.
        Return If(Act <> "", B.Post(WebUtility.HtmlDecode(Act), Inputs(Form, F)), Form)
    End Function

    ''' <summary>
    ''' A reason title with the checkbox ticked. Per the TopicSet test, ticking leaves the member's
    ''' points unchanged, so setup actions move no points.
    ''' </summary>
    Private Shared ReadOnly Quiet As String() = {"Title", "好文章！", "checkbox", "1"}

    Private Shared Function Points(Name As String) As Integer
        ' Read from UserInfo as admin; the -? allows negative totals.
        Return CInt(Rx(AdminMember().GetPage("UserInfo.aspx?UserName=" & Name), "积分</td><td[^>]*>(-?\d+)<"))
    End Function

    ''' <summary>The folder picture of the row titled Title in a topic list.</summary>
    Private Shared Function Folder(Html As String, Title As String) As String
        ' The title link may be wrapped in further tags, which (?:<[^>]+>)* skips. Title is not
        ' escaped.
        Return Rx(Html, "Images/(\w+\.gif)"" alt=""""></td>\s*<td>[^<]*<a [^>]*>(?:<[^>]+>)*" & Title & "<")
    End Function

    Private Shared Function AddBoard(A As Browser, Optional Manager As String = "") As Integer
        Dim Name = Unique("版块")
        ' Category 1 is the parent. Manager names the board's moderator, which the moderator tests
        ' rely on.
        A.PostBack("Admin_BoardAdd.aspx", A.GetPage("Admin_BoardAdd.aspx"), "ParentID", "1", "BoardName", Name, "Introduce", "i", "Manager", Manager, "BoardImg", "", "Button1", "添加论坛")
        ' The new board's ID, taken from the admin list by its unique name.
        Return CInt(Rx(A.GetPage("Admin_Board.aspx"), Name & "</span>.*?BoardID=(\d+)"))
    End Function

    Private Shared Sub DelBoard(A As Browser, Board As Integer)
        A.GetPage("Admin_Board.aspx?Action=Del&ParentID=1&BoardID=" & Board)
    End Sub

    <Fact>
    Public Sub TopicList_PinnedFirst_TwentyAPage_QuickPost()
        ' 22 topics go into a board of their own, so positions and counts are exact.
        Dim A = Browser.Admin(), M = NewMember(), T = Unique("t"), Board = AddBoard(A), Ids As New List(Of Integer)
        For i = 0 To 21 : Ids.Add(NewTopic(M.B, T & "_" & i, Board)) : Next
        ' AdminMember is called here without parentheses, so each Manage gets a freshly signed-in
        ' admin. The oldest topic, _0, is pinned.
        Manage(AdminMember, "Top", Board, Ids(0), 0, Quiet)
        ' Posted in board 2 and made all-top there, so it must also head the new board's list.
        Dim AllTop = NewTopic(M.B, T & "_all")
        Try
            Manage(AdminMember, "AllTop", 2, AllTop, 0, Quiet)
            Dim P1 = List(M.B, Board), Pos = Function(S As String) P1.IndexOf(">" & T & S & "<")
            ' Page 1 order: all-top, pinned _0, then newest first from _21 down to _2, with _1
            ' pushed to page 2. Pos gives -1 when a title is missing.
            Assert.True(Pos("_all") > 0 AndAlso Pos("_all") < Pos("_0") AndAlso Pos("_0") < Pos("_21") AndAlso Pos("_21") < Pos("_2") AndAlso Pos("_1") = -1, P1)
            Assert.Equal({"AllTop_Folder.gif", "Top_Folder.gif", "Folder.gif"}, {Folder(P1, T & "_all"), Folder(P1, T & "_0"), Folder(P1, T & "_21")})
            ' The count reads 21, with 22 topics in the board and _0 pinned.
            Assert.Contains("共 <b>21</b> 条记录", P1)
            ' Page 2 holds _1 and repeats neither the pinned nor the all-top row.
            Assert.True(Has(List(M.B, Board, "&Page=2"), ">" & T & "_1<", "!>" & T & "_0<", "!" & T & "_all"))
            Dim Quick = Rx(P1, "<form method=""post"" action=""(SavePost\.aspx\?Action=New&BoardID=" & Board & ")"">")
            ' The quick-post form appears for a member only; a visitor's list has no SavePost
            ' form.
            Assert.True(Quick <> "" AndAlso Not List(New Browser(), Board).Contains("SavePost.aspx"))
            M.B.Post(Quick, "Title", T & "_q", "Content", "quick")
            P1 = List(M.B, Board)
            ' A new topic lands after the pinned one and before the older topics.
            Assert.InRange(Pos("_q"), Pos("_0"), Pos("_21"))
        Finally
            ' Cleanup runs even on failure: the all-top topic is deleted from board 2 and the
            ' board is removed.
            Manage(AdminMember, "DelTopic", 2, AllTop, 0, Quiet)
            DelBoard(A, Board)
        End Try
    End Sub

    <Fact>
    Public Sub TopicList_FolderByState_Digest_BadWords_NoBoard1()
        Dim A = Browser.Admin(), M = NewMember(), T = Unique("f")
        Dim Hot = NewTopic(M.B, T & "hot"), Dig = NewTopic(M.B, T & "dig"), Lck = NewTopic(M.B, T & "lock")
        NewTopic(M.B, T & "poll", Vote:="a" & vbCrLf & "b")
        ' 11 replies make the topic hot.
        For i = 1 To 11 : Save(M.B, "Reply", 2, "ID", Hot, "Content", "r" & i) : Next
        Manage(AdminMember, "Digest", 2, Dig, 0, Quiet)
        Manage(AdminMember, "Lock", 2, Lck, 0, Quiet)
        Dim L = List(M.B)
        Assert.Equal({"Hot_Folder.gif", "BEST_Folder.gif", "Lock_Folder.gif", "VOTE_Folder.gif"}, {"hot", "dig", "lock", "poll"}.Select(Function(S) Folder(L, T & S)))
        ' A poll shows its vote count, still 0, after the title.
        Assert.Contains(">" & T & "poll</a>&nbsp;&nbsp;票数:0", L)
        ' Type=Digest lists digest topics only.
        Dim D = List(M.B, 2, "&Type=Digest")
        Assert.True(Has(D, ">" & T & "dig<", "!" & T & "hot"), D)
        Manage(AdminMember, "UnDigest", 2, Dig, 0, Quiet)
        Manage(AdminMember, "UnLock", 2, Lck, 0, Quiet)
        L = List(M.B)
        Assert.Equal({"Folder.gif", "Folder.gif"}, {Folder(L, T & "dig"), Folder(L, T & "lock")})
        Assert.DoesNotContain(T & "dig", List(M.B, 2, "&Type=Digest"))

        ' Old is the current bad-word list as it sits in the attribute, still HTML-encoded; it is
        ' decoded when written back.
        Dim Html = A.GetPage("Admin_SysConfig.aspx"), Bad = Unique("坏"), Old = Rx(Html, "name=""BadWords""[^>]*value=""([^""]*)")
        ' The title is saved before the word is added, so the masking shown below applies to
        ' titles already stored.
        NewTopic(M.B, "a" & Bad & "b")
        Try
            ' The new word is appended with a | separator. IsOpen and Submit1 are named because
            ' Inputs skips radios and submits.
            A.PostBack("Admin_SysConfig.aspx", Html, Inputs(Html, "BadWords", Old & "|" & Bad, "IsOpen", "Radio2", "Submit1", "保存设置"))
            L = List(M.B)
            ' The 9-character word shows as ***, three asterisks whatever its length.
            Assert.True(Has(L, ">a***b<", "!" & Bad))
        Finally
            ' The form is fetched again before restoring, so the other settings are posted as they
            ' now stand.
            Html = A.GetPage("Admin_SysConfig.aspx")
            A.PostBack("Admin_SysConfig.aspx", Html, Inputs(Html, "BadWords", WebUtility.HtmlDecode(Old), "IsOpen", "Radio2", "Submit1", "保存设置"))
        End Try
        ' Without a BoardID, the list gives 1.
        M.B.GetPage("BBSList.aspx")
        Assert.Equal(1, Err(M.B))
    End Sub

    <Fact>
    Public Sub PostForm_Forms_QuoteForYReply_OwnTextForEdit()
        ' The title has quotes and a tag, and the body a closing textarea and an entity, so each
        ' form must encode them to keep its markup intact.
        Dim M = NewMember(), T = Unique("p") & " ""q"" <i>", Body = Unique("b") & " </textarea> &lt;"
        ' First is the topic's own post, found by its unique body.
        Dim Tid = NewTopic(M.B, T, 2, Body), First = PostID(Body), Form = Function(Q As String) M.B.GetPage("Post.aspx?BoardID=2&Action=" & Q)
        ' A plain member's form has neither poll lines nor the font colour field; the admin's has
        ' FontC.
        Assert.True(Has(Form("New"), "action=""SavePost.aspx?Action=New&BoardID=2""", "!name=""vote""", "!name=""FontC"""))
        Assert.Contains("name=""FontC""", AdminMember.GetPage("Post.aspx?Action=New&BoardID=2"))
        Assert.True(Has(Form("Vote"), "action=""SavePost.aspx?Action=Vote&BoardID=2""", "name=""vote""", "name=""VoteType"" value=""1"""))
        Assert.True(Has(Form("Reply&ID=" & Tid), "action=""SavePost.aspx?Action=Reply&BoardID=2""", "name=""ID"" value=""" & Tid & """"))
        ' YReply fills the textarea with the quoted post: author, time, HTML-encoded body, then
        ' [/QUOTE].
        Assert.Matches("<textarea name=""Content""[^>]*>\[QUOTE\]\[B\]以下是引用\[I\]" & M.Name & "在[^\[]+\[/I\]的发言：\[/B\]\s*" & Regex.Escape(WebUtility.HtmlEncode(Body)) & "\[/QUOTE\]</textarea>",
                       Form($"YReply&ID={Tid}&ReplyID={First}"))
        ' Edit fills the title input (maxlength 100) and the textarea from the post, encoded.
        Assert.True(Has(Form($"Edit&ID={Tid}&ReplyID={First}"), "maxlength=""100"" value=""" & WebUtility.HtmlEncode(T) & """>",
                        ">" & WebUtility.HtmlEncode(Body) & "</textarea>", "name=""ReplyID"" value=""" & First & """"), M.B.LastUrl)
    End Sub

    <Fact>
    Public Sub PostForm_Checks_9_1_10_23_24_25()
        Dim M = NewMember(), O = NewMember(), Body = Unique("own"), Tid = NewTopic(O.B, Unique("p"), 2, Body)
        Dim Edit = $"Post.aspx?Action=Edit&BoardID=2&ID={Tid}&ReplyID={PostID(Body)}"
        ' Cases are browser, URL and ErrNum: a visitor gets 9; a missing board, action, ID or
        ' ReplyID gets 1; an unknown board 10; another member's post 23; the admin 0; an unknown
        ' reply or topic 24.
        For Each C In {(New Browser(), "Post.aspx?Action=New&BoardID=2", 9), (M.B, "Post.aspx?Action=New", 1), (M.B, "Post.aspx?Action=New&BoardID=999999", 10),
                       (M.B, "Post.aspx?Action=Other&BoardID=2", 1), (M.B, "Post.aspx?Action=Reply&BoardID=2", 1), (M.B, "Post.aspx?Action=Edit&BoardID=2&ID=" & Tid, 1),
                       (M.B, Edit, 23), (AdminMember(), Edit, 0), (AdminMember(), Edit & "0000", 24), (AdminMember(), Edit.Replace("ID=" & Tid, "ID=999999"), 24)}
            C.Item1.GetPage(C.Item2)
            Assert.True(C.Item3 = Err(C.Item1), C.Item2 & " -> " & C.Item1.LastUrl)
        Next
        ' Once the topic is locked, even its author gets 25 on the edit form.
        Manage(AdminMember, "Lock", 2, Tid, 0, Quiet)
        O.B.GetPage(Edit)
        Assert.Equal(25, Err(O.B))
    End Sub

    <Fact>
    Public Sub SavePost_Topic_Reply_QuotedReply_Edit()
        Dim M = NewMember(), O = NewMember(), T = Unique("s"), Body = Unique("b"), Re = Unique("re"), Q = Unique("q")
        Assert.Contains("发表贴子成功", Save(M.B, "New", 2, "Title", T, "Content", Body))
        Dim Tid = Rx(List(M.B), "ID=(\d+)"">" & T & "<"), First = CStr(PostID(Body))
        Assert.Contains("回复贴子成功", Save(O.B, "Reply", 2, "ID", Tid, "Content", Re))
        Dim Quote = Rx(O.B.GetPage($"Post.aspx?Action=YReply&BoardID=2&ID={Tid}&ReplyID={First}"), "<textarea name=""Content""[^>]*>([^<]*)</textarea>")
        ' The quote form's text is decoded and posted back with Q appended, so the saved reply
        ' nests the quote.
        Assert.Contains("回复贴子成功", Save(O.B, "YReply", 2, "ID", Tid, "ReplyID", First, "Content", WebUtility.HtmlDecode(Quote) & Q))
        ' Body ends the first quote and Q ends the reply; quoting that reply wraps it in a further
        ' [/QUOTE].
        Assert.Contains(Body & "[/QUOTE]" & Q & "[/QUOTE]", AdminMember.GetPage("Post.aspx?Action=YReply&BoardID=2&ID=0&ReplyID=" & PostID(Q)))
        Dim Row = Rx(List(M.B), "(>" & T & "<.*?</tr>)")
        ' The row shows 2 replies, the last by O.
        Assert.True(Has(Row, ">2/", "by " & O.Name), Row)
        Dim Rid = PostID(Re)
        ' Editing a reply with an empty title is accepted, and the post keeps its ID.
        Assert.Contains("编辑贴子成功", Save(O.B, "Edit", 2, "ID", Tid, "ReplyID", Rid, "Title", "", "Content", Re & "x"))
        Assert.Equal(Rid, PostID(Re & "x"))
        ' Editing the first post with a title renames the topic in the list.
        Assert.Contains("编辑贴子成功", Save(M.B, "Edit", 2, "ID", Tid, "ReplyID", First, "Title", T & "new", "Content", Body))
        Assert.Contains(">" & T & "new<", List(M.B))
    End Sub

    <Fact>
    Public Sub SavePost_Rules_26_13_19_25_4_EditOthersNeedsRight()
        Dim A = Browser.Admin(), M = NewMember(), O = NewMember(), T = Unique("r"), Body = Unique("b"), Tid = CStr(NewTopic(M.B, T, 2, Body)), First = CStr(PostID(Body))
        For Each C In {(M.B, "New", {"Title", "x", "Content", ""}, 26), (New Browser(), "New", {"Title", "x", "Content", "c"}, 9),
                       (M.B, "New", {"Title", "x", "Content", New String("y"c, 50001)}, 13), (M.B, "New", {"Title", New String("汉"c, 51), "Content", "c"}, 13),
                       (M.B, "Reply", {"ID", "999999", "Content", "c"}, 18), (M.B, "Vote", {"Title", "x", "Content", "c", "vote", vbCrLf & " " & vbCrLf}, 14),
                       (O.B, "Edit", {"ID", Tid, "ReplyID", First, "Title", "hack", "Content", "hack"}, 23),
                       (AdminMember(), "Edit", {"ID", Tid, "ReplyID", First, "Title", "", "Content", Body}, 0)}
            Save(C.Item1, C.Item2, 2, C.Item3)
            Assert.True(C.Item4 = Err(C.Item1), C.Item2 & " " & C.Item4 & " -> " & C.Item1.LastUrl)
        Next
        ' The admin's edit had an empty title, so the list shows the default title.
        Assert.Equal("无标题", Rx(List(M.B), "ID=" & Tid & """>([^<]*)<"))
        ' A reply sent with a foreign referer value gives 4.
        M.B.PostFrom("http://elsewhere.example/", "SavePost.aspx?Action=Reply&BoardID=2", "ID", Tid, "Content", "c")
        Assert.Equal(4, Err(M.B))
        Manage(AdminMember, "Lock", 2, Tid, 0, Quiet)
        ' Locked: a reply gives 19 and the author's edit 25.
        Save(O.B, "Reply", 2, "ID", Tid, "Content", "c")
        Assert.Equal(19, Err(O.B))
        Save(M.B, "Edit", 2, "ID", Tid, "ReplyID", First, "Title", "t", "Content", "c")
        Assert.Equal(25, Err(M.B))
        ' Mo manages a new board and edits M's topic there, which a plain member may not do.
        Dim Mo = NewMember(), Board = AddBoard(A, Mo.Name), Tid2 = NewTopic(M.B, Unique("r"), Board, Body & "2")
        Assert.Contains("编辑贴子成功", Save(Mo.B, "Edit", Board, "ID", Tid2, "ReplyID", PostID(Body & "2"), "Title", T & "mod", "Content", "c"))
        Assert.Contains(">" & T & "mod<", List(M.B, Board))
        DelBoard(A, Board)
    End Sub

    <Fact>
    Public Sub SavePost_Poll_OptionALine_TwelveAtMost()
        Dim M = NewMember(), V = NewMember(), W = NewMember()
        ' 14 lines, the second blank.
        Dim Tid = NewTopic(M.B, Unique("poll"), Vote:=String.Join(vbCrLf, Enumerable.Range(1, 14).Select(Function(i) If(i = 2, "", "o" & i))))
        V.B.Post("Vote.aspx?BoardID=2", "ID", Tid, "Vote", "10")   ' 12 lines read, the empty one skipped: 11 options
        W.B.Post("Vote.aspx?BoardID=2", "ID", Tid, "Vote", "11")
        Dim Show = M.B.GetPage("Vote.aspx?Action=Show&BoardID=2&ID=" & Tid)
        ' Vote 10 counts from 0 and shows as 第 11 项. 11 is past the last option, so W is not
        ' recorded.
        Assert.True(Has(Show, V.Name & "</a></td><td>第 11 项", "!" & W.Name), Show)
        Assert.Matches("ID=" & Tid & """>[^<]*</a>&nbsp;&nbsp;票数:1<", List(M.B))
    End Sub

    <Fact>
    Public Sub TopicSet_ConfirmSave_PointsUnlessTicked_Logged()
        Dim A = Browser.Admin(), M = NewMember(), T = Unique("ts"), Why = Unique("因"), Tid = NewTopic(M.B, T), P0 = Points(M.Name)
        ' The Top form posts to SaveTop, with Remark defaulting to 20.
        Dim Form = AdminMember.GetPage("TopicSet.aspx?Action=Top&BoardID=2&ID=" & Tid)
        Assert.True(Has(Form, $"action=""TopicSet.aspx?Action=SaveTop&BoardID=2&ID={Tid}&ReplyID=0""", "name=""Remark"" size=""5"" value=""20"""), Form)
        ' The checkbox is not ticked, so the default amounts apply: points go up by 20.
        Dim R = Manage(AdminMember, "Top", 2, Tid, 0, "Content", Why)
        Assert.True(Has(R, "固顶贴子《" & T & "》成功", "金钱25，积分20，魅力15"), R)
        Assert.Equal(P0 + 20, Points(M.Name))
        Assert.Equal("Top_Folder.gif", Folder(List(M.B), T))
        Assert.Contains($"固顶贴子《{T}》 原因：{Why}，用户操作：金钱25，积分20，魅力15", A.GetPage("Admin_SystemLog.aspx?LogType=1"))
        ' Ticked checkbox: the Remark of -7 is not applied, and points stay the same.
        Assert.Contains("取消固顶《" & T & "》成功", Manage(AdminMember, "UnTop", 2, Tid, 0, "Content", Why, "Remark", "-7", "checkbox", "1"))
        Assert.Equal(P0 + 20, Points(M.Name))
        Assert.Equal("Folder.gif", Folder(List(M.B), T))
        Assert.Contains($"取消固顶《{T}》 原因：{Why}，用户操作：没有对用户进行分值操作", A.GetPage("Admin_SystemLog.aspx?LogType=1"))
    End Sub

    <Fact>
    Public Sub TopicSet_DeleteReply_Move_DeleteTopic()
        Dim A = Browser.Admin(), M = NewMember(), O = NewMember(), T = Unique("d"), Re = Unique("re"), Board = AddBoard(A), Tid = NewTopic(M.B, T)
        Save(O.B, "Reply", 2, "ID", Tid, "Content", Re)
        Dim Rid = PostID(Re), P0 = Points(O.Name)
        ' Deleting a reply takes 20 points from its author and leaves the topic with 0 replies.
        Assert.Contains("删除贴子《" & T & "》成功", Manage(AdminMember, "DelArticle", 2, Tid, Rid, "Title", "广告贴"))
        Assert.Equal(P0 - 20, Points(O.Name))
        Assert.DoesNotContain(Re, AdminMember.GetPage("Post.aspx?Action=YReply&BoardID=2&ID=0&ReplyID=" & Rid))
        Assert.Contains(">0/", Rx(List(M.B), "(>" & T & "<.*?</tr>)"))

        Assert.Contains("<option value=""" & Board & """>", AdminMember.GetPage("TopicSet.aspx?Action=MoveTopic&BoardID=2&ID=" & Tid))
        ' The move is posted straight to SaveMoveTopic without its form.
        Dim R = AdminMember.Post("TopicSet.aspx?Action=SaveMoveTopic&BoardID=2&ID=" & Tid, "ToBoardID", Board)
        Assert.True(R.Contains("转移贴子《" & T & "》成功") AndAlso R.Contains("BBSList.aspx?BoardID=" & Board & """"), R)
        Assert.True(List(M.B, Board).Contains(">" & T & "<") AndAlso Not List(M.B).Contains(">" & T & "<"))
        Assert.Contains("转移贴子《" & T & "》", A.GetPage("Admin_SystemLog.aspx?LogType=1"))
        P0 = Points(M.Name)
        Assert.Contains("删除主题《" & T & "》成功", Manage(AdminMember, "DelTopic", Board, Tid, 0, "Title", "重复发贴"))
        ' Deleting the topic takes 20 points from its author.
        Assert.Equal(P0 - 20, Points(M.Name))
        Assert.DoesNotContain(">" & T & "<", List(M.B, Board))
        DelBoard(A, Board)
    End Sub

    <Fact>
    Public Sub TopicSet_Errors_27_58_62_63_64_65_66()
        ' Mo manages Board only. Own is M's topic in Board; Tid is in board 2.
        Dim A = Browser.Admin(), M = NewMember(), Mo = NewMember(), Board = AddBoard(A, Mo.Name), T = Unique("e"), Tid = NewTopic(M.B, T), Own = NewTopic(M.B, Unique("e"), Board)
        ' Runs Manage and compares the ErrNum of that browser's last request.
        Dim Check = Sub(B As Browser, N As Integer, Action As String, Bd As Integer, ID As Integer, F As String())
                        Manage(B, Action, Bd, ID, 0, F)
                        Assert.True(N = Err(B), Action & " " & N & " -> " & B.LastUrl)
                    End Sub
        ' A manager may pin in its own board only, and may not make a topic all-top.
        Check(Mo.B, 27, "Top", 2, Tid, Quiet)
        Check(Mo.B, 0, "Top", Board, Own, Quiet)
        Check(Mo.B, 27, "AllTop", Board, Own, Quiet)
        ' Empty Title and Content give 62.
        Check(AdminMember, 62, "DelTopic", Board, Own, {"Title", "", "Content", ""})
        ' Own was pinned at 744, so pinning again gives 63, unlocking an unlocked topic 63, and
        ' making a pinned topic all-top 64.
        Check(AdminMember, 63, "Top", Board, Own, Quiet)
        Check(AdminMember, 63, "UnLock", Board, Own, Quiet)
        Check(AdminMember, 64, "AllTop", Board, Own, Quiet)
        Check(AdminMember, 5, "Top", 2, 999999, Quiet)
        ' Tid is made all-top; pinning it then gives 65 and all-top again 63. Finally undoes it.
        Check(AdminMember, 0, "AllTop", 2, Tid, Quiet)
        Try
            Check(AdminMember, 65, "Top", 2, Tid, Quiet)
            Check(AdminMember, 63, "AllTop", 2, Tid, Quiet)
        Finally
            Check(AdminMember, 0, "UnAllTop", 2, Tid, Quiet)
        End Try
        Dim E = AdminMember()
        E.PostFrom("http://elsewhere.example/", "TopicSet.aspx?Action=SaveLock&BoardID=2&ID=" & Tid, "Title", "x")
        Assert.Equal(4, Err(E))
        ' A fresh admin browser per case, so Err reads that case alone. Moving to the same board
        ' gives 58; to 0 or to category 1 gives 66.
        For Each C In {(2, 58), (0, 66), (1, 66)}
            Dim B = AdminMember()
            B.Post("TopicSet.aspx?Action=SaveMoveTopic&BoardID=2&ID=" & Tid, "ToBoardID", C.Item1)
            Assert.Equal(C.Item2, Err(B))
        Next
        ' After the failed moves and UnAllTop, Tid stays in board 2 with a plain folder.
        Assert.Equal("Folder.gif", Folder(List(M.B), T))
        Dim Html = A.GetPage("Admin_UserEdit.aspx?UserID=" & Mo.ID), P0 = Points(M.Name)   ' still the board's manager, in a class that may not delete
        A.PostBack("Admin_UserEdit.aspx?UserID=" & Mo.ID, Html, Inputs(Html, "ClassID", "4", "Submit1", "保存修改"))
        ' The delete is refused with 27, and no points are taken.
        Check(Mo.B, 27, "DelTopic", Board, Own, {"Title", "x"})
        Assert.Equal(P0, Points(M.Name))
        DelBoard(A, Board)
    End Sub

    <Fact>
    Public Sub Search_TitleOrContent_Boards_Days_TopicType()
        ' The title holds K between x and y, the body holds C, and a reply holds R.
        Dim M = NewMember(), K = Unique("kw"), C = Unique("cw"), R = Unique("rw"), Tid = NewTopic(M.B, "x " & K & " y", 2, "body " & C)
        Save(M.B, "Reply", 2, "ID", Tid, "Content", "reply " & R)
        ' Cat is the category option whose value lists board IDs, including 2, and ends in 0.
        Dim S = M.B.GetPage("Search.aspx"), Cat = Rx(S, "<option value=""([\d,]*\b2,[\d,]*0)"">╋")
        Assert.True(S.Contains("<option value=""2"">") AndAlso Cat <> "", S)
        ' Says whether the topic appears in the result page.
        Dim Find = Function(W As String, Type As String, Topic As Integer, Days As Integer, Board As String) M.B.GetPage(
            $"Result.aspx?KeyWord={W}&SearchType={Type}&TopicType={Topic}&DateType={Days}&BoardID={Board}").Contains(">x " & K & " y<")
        ' Title search finds K but not C, content search finds C, and the reply's R is found only
        ' with TopicType 0.
        Assert.Equal({True, False, True, False, True}, {Find(K, "Title", 1, 0, "all"), Find(C, "Title", 1, 0, "all"), Find(C, "Content", 1, 0, "all"),
                     Find(R, "Content", 1, 0, "all"), Find(R, "Content", 0, 0, "all")})
        ' Days 1 and 7 include a topic posted now, and an unknown board finds nothing. + is a
        ' space in the query: "y K" finds the topic, while adding zz, which it lacks, misses it.
        Assert.Equal({True, True, False, True, False}, {Find(K, "Title", 1, 1, "2"), Find(K, "Title", 1, 7, Cat), Find(K, "Title", 1, 0, "999999"),
                     Find("y+" & K, "Title", 1, 0, "all"), Find("zz+" & K, "Title", 1, 0, "all")})
    End Sub

    <Fact>
    Public Sub Search_TodayMineDigest_Paging_47_69()
        Dim M = NewMember(), O = NewMember(), K = Unique("pg"), G As New Browser()
        For i = 0 To 20 : NewTopic(M.B, K & "_" & i) : Next
        Dim Other = NewTopic(O.B, Unique("o")), Count = Function(H As String) Regex.Matches(H, ">" & K & "_\d+<").Count
        Save(M.B, "Reply", 2, "ID", Other, "Content", "mine too")
        Dim P1 = M.B.GetPage("Result.aspx?KeyWord=" & K & "&SearchType=Title&TopicType=1&DateType=0&BoardID=all")
        ' 21 records at 20 a page.
        Assert.True(P1.Contains("共 <b>21</b> 条记录") AndAlso Count(P1) = 20, P1)
        ' The page-2 link is HTML-decoded and appended to Result.aspx.
        Dim P2 = M.B.GetPage("Result.aspx" & WebUtility.HtmlDecode(Rx(P1, "href=""(\?Page=2&[^""]+)""")))
        ' The oldest, _0, is alone on page 2.
        Assert.True(P2.Contains(">" & K & "_0<") AndAlso Count(P2) = 1, P2)
        ' Myself counts M's 21 topics plus the one M replied to: 22.
        Assert.Contains("共 <b>22</b> 条记录", M.B.GetPage("Result.aspx?Group=Myself"))
        Assert.Contains(">" & K & "_20<", M.B.GetPage("Result.aspx?Group=Today"))
        Manage(AdminMember, "Digest", 2, Other, 0, Quiet)
        Dim Dig = M.B.GetPage("Result.aspx?Group=IsDigest")
        ' The Digest group shows Other and none of M's topics.
        Assert.True(Dig.Contains("ID=" & Other & """") AndAlso Count(Dig) = 0, Dig)
        Manage(AdminMember, "UnDigest", 2, Other, 0, Quiet)
        ' An empty keyword gives 47; "the" and a keyword with ガ give 69.
        For Each Q In {("", 47), ("the", 69), ("ガ" & K, 69)}
            M.B.GetPage("Result.aspx?SearchType=Title&BoardID=all&KeyWord=" & Uri.EscapeDataString(Q.Item1))
            Assert.Equal(Q.Item2, Err(M.B))
        Next
        G.GetPage("Result.aspx?Group=Today")
        Assert.Equal(9, Err(G))
    End Sub

    <Fact>
    Public Sub Vote_SingleMultiple_Once16_Voters()
        Dim M = NewMember(), V = NewMember(), G As New Browser(), Abc = "a" & vbCrLf & "b" & vbCrLf & "c"
        ' S allows one choice and Mu several, each with 3 options.
        Dim S = NewTopic(M.B, Unique("v"), Vote:=Abc), Mu = NewTopic(M.B, Unique("v"), Vote:=Abc, VoteType:="1")
        Dim Vote = Function(B As Browser, ID As Integer, C As String)
                       B.Post("Vote.aspx?BoardID=2", "ID", ID, "Vote", C)
                       Return Err(B)
                   End Function
        ' In order: V picks 1 on S, M picks 2, V picks 0 and 2 on Mu, V on S again gives 16, V
        ' with nothing on Mu 15, a visitor 9, M with 1 and 3 on Mu 15 (3 is past the last option),
        ' and M with "1,1" 0.
        Assert.Equal({0, 0, 0, 16, 15, 9, 15, 0}, {Vote(V.B, S, "1"), Vote(M.B, S, "2"), Vote(V.B, Mu, "0,2"), Vote(V.B, S, "0"), Vote(V.B, Mu, ""), Vote(G, S, "1"), Vote(M.B, Mu, "1,3"), Vote(M.B, Mu, "1,1")})
        Dim L = List(M.B)
        Assert.Matches("ID=" & S & """>[^<]*</a>&nbsp;&nbsp;票数:2<", L)
        ' Mu has 3 votes: two from V and one from M, whose repeated choice counts once.
        Assert.Matches("ID=" & Mu & """>[^<]*</a>&nbsp;&nbsp;票数:3<", L)
        ' Show lists options counting from 1.
        Assert.Matches("(?s)" & V.Name & "</a></td><td>第 2 项.*" & M.Name & "</a></td><td>第 3 项", V.B.GetPage("Vote.aspx?Action=Show&BoardID=2&ID=" & S))
        Assert.True(Has(V.B.GetPage("Vote.aspx?Action=Show&BoardID=2&ID=" & Mu), V.Name & "</a></td><td>第 1,3 项", M.Name & "</a></td><td>第 2 项<"))
    End Sub

    <Fact>
    Public Sub FavList_Add67_Paged_DeleteOwnOnly()
        Dim M = NewMember(), O = NewMember(), T = Unique("fav")
        Dim Ids = Enumerable.Range(0, 21).Select(Function(i) NewTopic(M.B, T & "_" & i)).ToList()
        For Each Id In Ids
            Assert.Contains("已经把这个贴子加入收藏夹", M.B.GetPage("FavList.aspx?Action=Add&BoardID=2&ID=" & Id))
        Next
        ' A repeat gives 67, and an unknown topic 5.
        For Each C In {(Ids(0), 67), (999999, 5)}
            M.B.GetPage("FavList.aspx?Action=Add&BoardID=2&ID=" & C.Item1)
            Assert.Equal(C.Item2, Err(M.B))
        Next
        Dim P1 = M.B.GetPage("FavList.aspx")
        ' 20 a page, newest first: _20 on page 1 and _0 on page 2.
        Assert.True(P1.Contains("共 <b>21</b> 条记录") AndAlso P1.Contains(">" & T & "_20<") AndAlso Not P1.Contains(">" & T & "_0<"), P1)
        ' The favourite's own ID from the checkbox value, not the topic ID.
        Dim Fav = Rx(M.B.GetPage("FavList.aspx?Page=2"), "name=""ID"" value=""(\d+)""></td><td><a href=""BBSDisp\.aspx\?BoardID=2&ID=" & Ids(0) & """>" & T & "_0<")
        Assert.NotEqual("", Fav)
        ' Another member deleting it gives 1, and the entry stays.
        O.B.Post("FavList.aspx?Action=Del", "ID", Fav)
        Assert.Equal(1, Err(O.B))
        Assert.Contains(">" & T & "_0<", M.B.GetPage("FavList.aspx?Page=2"))
        M.B.Post("FavList.aspx?Action=Del", "ID", Fav)
        Assert.DoesNotContain(">" & T & "_0<", M.B.GetPage("FavList.aspx?Page=2"))
        ' 20 remain.
        Assert.Contains("共 <b>20</b> 条记录", M.B.GetPage("FavList.aspx"))
    End Sub

    <Fact>
    Public Sub Message_Send_UnreadBold_Read_Trash_Purge()
        Dim S = NewMember(), R1 = NewMember(), R2 = NewMember(), T = Unique("msg"), Body = Unique("body"), Box = Function(B As Browser, N As String) B.GetPage("Message.aspx?Action=" & N)
        ' Comma-separated recipients each get a copy, and the outbox shows a row for each.
        Assert.Contains("短信已经发送成功", S.B.Post("Message.aspx?Action=SendMessage", "SendTo", R1.Name & "," & R2.Name, "Title", T, "Content", Body))
        Dim Out = Box(S.B, "Outbox")
        Assert.Matches(">" & T & "</a></td><td><a[^>]*>" & R1.Name & "<", Out)
        Assert.Matches(">" & T & "</a></td><td><a[^>]*>" & R2.Name & "<", Out)
        ' The unread message is bold in the inbox.
        Dim Id = Rx(Box(R1.B, "Inbox"), "ID=(\d+)""><b>" & T & "</b></a></td><td><a[^>]*>" & S.Name & "<")
        Assert.NotEqual("", Id)
        Assert.Contains(Body, Box(R1.B, "View&ID=" & Id))
        ' After viewing, the title is no longer bold.
        Assert.Contains("ID=" & Id & """>" & T & "</a>", Box(R1.B, "Inbox"))
        Assert.Contains("<b>" & T & "</b>", Box(R2.B, "Inbox"))
        ' DelInbox moves the message to Delbox, and Del removes it there; R1 then gets 39 while
        ' the sender can still view it.
        R1.B.Post("Message.aspx?Action=DelInbox", "DelID", Id, "submit", "删除")
        Assert.True(Box(R1.B, "Delbox").Contains("ID=" & Id & """>" & T & "<") AndAlso Not Box(R1.B, "Inbox").Contains(">" & T & "<"))
        R1.B.Post("Message.aspx?Action=Del", "DelID", Id, "submit", "删除")
        Assert.DoesNotContain(">" & T & "<", Box(R1.B, "Delbox"))
        Box(R1.B, "View&ID=" & Id)
        Assert.Equal(39, Err(R1.B))
        Assert.Contains(Body, Box(S.B, "View&ID=" & Id))
    End Sub

    <Fact>
    Public Sub Message_Paging_ClearBoxes_40_43_44_39()
        Dim S = NewMember(), R = NewMember(), X = NewMember(), T = Unique("pm"), Box = Function(B As Browser, N As String) B.GetPage("Message.aspx?Action=" & N)
        Dim Send = Sub(B As Browser, N As String, Title As String) B.Post("Message.aspx?Action=SendMessage", "SendTo", N, "Title", Title, "Content", "c")
        For i = 0 To 10 : Send(S.B, R.Name, T & "_" & i) : Next
        Dim P1 = Box(R.B, "Inbox")   ' 11 and the welcome message
        ' 10 a page: _10 is on page 1, _0 on page 2, 12 in all.
        Assert.True(P1.Contains("共 <b>12</b> 条记录") AndAlso P1.Contains("<b>" & T & "_10</b>") AndAlso Not P1.Contains(T & "_0<"), P1)
        Assert.Contains("<b>" & T & "_0</b>", Box(R.B, "Inbox&Page=2"))
        ' Clearing the inbox moves all 12 to Delbox.
        R.B.Post("Message.aspx?Action=DelInbox", "submit", "清空")
        Assert.True(Box(R.B, "Delbox").Contains("共 <b>12</b> 条记录") AndAlso Not Box(R.B, "Inbox").Contains(T))
        ' Clearing the outbox leaves the sender's copies in its Delbox, where 886 reads an ID.
        S.B.Post("Message.aspx?Action=DelOutbox", "submit", "清空")
        Assert.DoesNotContain(T, Box(S.B, "Outbox"))
        R.B.Post("Message.aspx?Action=Del", "submit", "清空")
        Assert.DoesNotContain(T, Box(R.B, "Delbox"))
        Dim Id = Rx(Box(S.B, "Delbox"), "ID=(\d+)"">" & T & "_3<")
        Assert.NotEqual("", Id)
        ' X is neither sender nor recipient and gets 39.
        Box(X.B, "View&ID=" & Id)
        Assert.Equal(39, Err(X.B))
        ' An empty title gives 40, no recipient 40, an unknown name 44, and four names with a
        ' repeat 43.
        For Each C In {(R.Name, "", 40), ("", "t", 40), (Unique("nobody"), "t", 44), ($"{R.Name},{X.Name},{S.Name},{R.Name}", "t", 43)}
            Send(S.B, C.Item1, C.Item2)
            Assert.Equal(C.Item3, Err(S.B))
        Next
    End Sub

    <Fact>
    Public Sub ClassRights_7_27_23_20_21_17_12()
        Dim A = Browser.Admin(), M = NewMember(), O = NewMember(), Cls = Unique("组")
        Dim Others = NewTopic(O.B, Unique("c")), Body = Unique("b"), Own = NewTopic(M.B, Unique("c"), 2, Body), Poll = NewTopic(O.B, Unique("cv"), Vote:="a" & vbCrLf & "b")
        Dim First = PostID(Body), Edit = $"Post.aspx?Action=Edit&BoardID=2&ID={Own}&ReplyID={First}"
        ' A new class with those rights turned off and the message limits at 1, posted with
        ' explicit fields rather than through Inputs.
        A.PostBack("Admin_UserClass.aspx", A.GetPage("Admin_UserClass.aspx"), "ClassName", Cls, "SendMaxCount", "1", "SendMessageMaxSize", "1", "MessageMaxSize", "1", "AddUserClass", "添加",
                   "CanViewTopicDigest", "0", "CanNewTopicVote", "0", "CanPostTopicVote", "0", "CanPostMyTopic", "0", "CanPostOrtherTopic", "0", "CanSendMessage", "0", "CanEditMyTopic", "0")
        ' Cls is reused to hold the class ID.
        Cls = Rx(A.GetPage("Admin_UserClass.aspx"), Cls & "</span>.*?ClassID=(\d+)")
        Dim Html = A.GetPage("Admin_UserEdit.aspx?UserID=" & M.ID)
        A.PostBack("Admin_UserEdit.aspx?UserID=" & M.ID, Html, Inputs(Html, "ClassID", Cls, "Submit1", "保存修改"))
        Try
            ' Page is taken only so its request runs before Err is read.
            Dim Expect = Sub(N As Integer, Page As String) Assert.True(N = Err(M.B), N & " -> " & M.B.LastUrl)
            ' Digest view gives 7 and the plain list 0; the poll form 27; editing its own post 23;
            ' replying to its own topic 20 and to another's 21; voting 17; messaging 27.
            Expect(7, List(M.B, 2, "&Type=Digest"))
            Expect(0, List(M.B))
            Expect(27, M.B.GetPage("Post.aspx?Action=Vote&BoardID=2"))
            Expect(23, M.B.GetPage(Edit))
            Expect(20, Save(M.B, "Reply", 2, "ID", Own, "Content", "c"))
            Expect(21, Save(M.B, "Reply", 2, "ID", Others, "Content", "c"))
            Expect(17, M.B.Post("Vote.aspx?BoardID=2", "ID", Poll, "Vote", "0"))
            Expect(27, M.B.Post("Message.aspx?Action=SendMessage", "SendTo", O.Name, "Title", "t", "Content", "c"))
            Dim Url = "Admin_UserClass.aspx?Action=Edit&ClassID=" & Cls
            Html = A.GetPage(Url)
            ' CanNewTopic is turned off afterwards, so both the form and the save give 12.
            A.PostBack(Url, Html, Inputs(Html, "CanNewTopic", "0", "EditUserClass", "保存修改"))
            Expect(12, M.B.GetPage("Post.aspx?Action=New&BoardID=2"))
            Expect(12, Save(M.B, "New", 2, "Title", "t", "Content", "c"))
        Finally
            ' The class is deleted even on failure; M can then reply again.
            A.GetPage("Admin_UserClass.aspx?Action=Del&ClassID=" & Cls)
        End Try
        Assert.Contains("回复贴子成功", Save(M.B, "Reply", 2, "ID", Others, "Content", "c"))
    End Sub
End Class
