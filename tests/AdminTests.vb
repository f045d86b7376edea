Imports Xunit
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>The admin pages through the started forum: a test a job of the admin menu, then the rules they rest on.</summary>
Public Class AdminTests
    ''' <summary>
    ''' Denied is the text a page shows when the current session may not open it. Singleline lets
    ''' "." cross line breaks, so one match can span several table rows of a list page.
    ''' </summary>
    Const Denied = "本页面为管理员专用", Singleline As RegexOptions = RegexOptions.Singleline
    ''' <summary>
    ''' AppContext.BaseDirectory is the test project's bin/&lt;configuration&gt;/&lt;framework&gt;/
    ''' folder, so four steps up reach the folder above tests, and "run" sits under it. Backup paths
    ''' typed on the database page are resolved against this folder.
    ''' </summary>
    Private Shared ReadOnly RunDir As String = IO.Path.GetFullPath(AppContext.BaseDirectory & "../../../../run")   ' the forum's working folder

    ''' <summary>
    ''' Returns Prefix followed by the first eight hex digits of a new GUID. The "N" format has no
    ''' hyphens. Names therefore differ between runs that share one database, and they contain no
    ''' regex metacharacters, so tests can splice them into patterns.
    ''' </summary>
    Private Shared Function Unique(Prefix As String) As String
        Return Prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Name/value pairs of Html's text and hidden inputs (not __*), F (name, value, ...) replacing or added.</summary>
    Private Shared Function Inputs(Html As String, ParamArray F() As String) As List(Of String)
        ' P is a flat list that alternates name and value. Even indices hold names and odd indices
        ' hold values, which is the shape Browser.Post takes.
        Dim P As New List(Of String)
        ' The lookahead skips submit, radio and checkbox inputs, and (?!__) skips ASP.NET's own __
        ' fields, which PostBack adds itself. Group 2 is the name because group 1 is the
        ' alternation inside the lookahead. An input with no value attribute yields an empty
        ' value.
        For Each m As Match In Regex.Matches(Html, "<input(?![^>]*type=.?(submit|radio|checkbox))[^>]*name=['""](?!__)([^'""]+)[^>]*>", RegexOptions.IgnoreCase)
            P.AddRange({m.Groups(2).Value, WebUtility.HtmlDecode(Regex.Match(m.Value, "value=['""]([^'""]*)").Groups(1).Value)})
        Next
        ' F is read in pairs. A trailing odd element is ignored.
        For i = 0 To F.Length - 2 Step 2
            ' IndexOf finds the first occurrence of the string anywhere in P. The Mod 2 test
            ' accepts it only when it sits in a name slot, so a value that happens to equal the
            ' name is not overwritten. If the name is absent, or only appears as a value, the pair
            ' is appended instead. Example: the BBSName input plus ("BBSName", new name,
            ' "Submit1", "保存设置") replaces the name's value and appends the button pair.
            Dim k = P.IndexOf(F(i))
            If k >= 0 AndAlso k Mod 2 = 0 Then P(k + 1) = F(i + 1) Else P.AddRange({F(i), F(i + 1)})
        Next
        Return P
    End Function

    Private Shared Function Value(Html As String, Name As String) As String
        Dim P = Inputs(Html)
        ' Takes the element after the first list entry equal to Name, which is that input's value
        ' when Name appears in a name slot.
        Return P(P.IndexOf(Name) + 1)
    End Function

    ''' <summary>Opens Path and posts its form back: its inputs with F (name, value, ...; the button's among them).</summary>
    Private Shared Function Submit(B As Browser, Path As String, ParamArray F() As String) As String
        ' The form is fetched fresh so the posted __ fields belong to the current page state
        ' rather than an older copy.
        Dim Html = B.GetPage(Path)
        ' PostBack puts the page's __ hidden fields first, then the page's other inputs with F
        ' applied.
        Return B.PostBack(Path, Html, Inputs(Html, F).ToArray())
    End Function

    ''' <summary>A member (password pw1234) registered on the front page Register.aspx: his name, and Id his UserID.</summary>
    Private Shared Function NewMember(ByRef Id As String) As String
        ' A new Browser is used so the registration cookies go to a session of their own, apart
        ' from the admin's.
        Dim M As New Browser(), Name = Unique("m")
        Dim Html = M.Post("Register.aspx?Action=Save", "UserName", Name, "Password", "pw1234", "ChkPassword", "pw1234", "Email", Name & "@x.cn", "Question", "q", "Answer", "a", "Width", "32", "Height", "32")
        ' The UserID is read from the cookie that registration leaves on the base address. It is
        ' empty if registration failed.
        Id = Regex.Match(M.Cookies.GetCookieHeader(New Uri(Browser.Base)), "UserID=(\d+)").Groups(1).Value
        ' The registration response is the failure message, so a refused registration shows the
        ' page it produced.
        Assert.True(Id <> "", Html)
        Return Name
    End Function

    ''' <summary>Adds a board under ParentID (0: a category): its BoardID as Admin_Board lists it.</summary>
    Private Shared Function AddBoard(B As Browser, ParentID As String, Name As String) As String
        ' "Manager" names the seeded admin. An unknown manager is refused, as the next-but-one
        ' test checks.
        Assert.Contains("论坛添加成功", Submit(B, "Admin_BoardAdd.aspx", "ParentID", ParentID, "BoardName", Name, "Introduce", "i", "Manager", "admin", "Button1", "添加论坛"))
        ' The id is the first BoardID link that follows the board's name span in the list. This
        ' depends on Name being unique, so that it matches the new row.
        Return Regex.Match(B.GetPage("Admin_Board.aspx"), Name & "</span>.*?BoardID=(\d+)", Singleline).Groups(1).Value
    End Function

    <Fact>
    Public Sub SignIn_OpensEveryMenuPage_SignedOutOrUnlistedNumberShowsError()
        Dim Anon As New Browser(), Wrong As New Browser(), B = Browser.Admin()
        ' The password differs from the seeded "admin888" that Browser.Admin uses, so the login
        ' page must answer with its wrong-name-or-password message.
        Assert.Contains("用户名或密码错误", Submit(Wrong, "admin_login.aspx", "AdminName", "admin", "Password", "admin8889", "Submit1", "登录"))
        ' After a good login the redirects end on the admin index. LastUrl records the final
        ' address.
        Assert.EndsWith("Admin_Index.aspx", B.LastUrl)
        ' Hrefs are HTML-decoded so that &amp; in a query string becomes a usable &.
        Dim Links = Regex.Matches(B.GetPage("Admin_Left.aspx"), "href=""(\w+\.aspx[^""]*)""").Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToList()
        ' The left menu is pinned to exactly 16 pages. Adding or removing a menu entry changes
        ' this count.
        Assert.Equal(16, Links.Count)
        For Each P In Links
            Dim Html = B.GetPage(P)
            ' Each page must answer 200, show no error box, and be complete up to </html>. The
            ' path is the failure message, so a failing page names itself.
            Assert.True(B.LastStatus = HttpStatusCode.OK AndAlso Not Html.Contains("错误信息") AndAlso Html.Contains("</html>"), P)
            Assert.Equal("text/html; charset=utf-8", B.LastContentType)
            ' A fresh, signed-out Browser must be refused on every menu page, not only on the
            ' index.
            Assert.Contains(Denied, Anon.GetPage(P))
        Next
        Assert.Contains(Denied, B.GetPage("Admin_Database.aspx"))   ' no Action: number 0, in no Authority
    End Sub

    <Fact>
    Public Sub ServerInfo_FillsTheFigures_ChecksATypedProgID_CpuButton()
        Dim B = Browser.Admin(), Html = B.GetPage("Admin_ServerInfo.aspx")
        ' Maps each span id to its inner text. ToDictionary throws if two spans share an id.
        Dim L = Regex.Matches(Html, "<span id=""(\w+)""[^>]*>(.*?)</span>").ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
        ' on this host OS (Windows names only) and Lj_Dir (drive letters) stay empty
        Assert.All(L.Keys.Except({"OS", "Lj_Dir", "CkObj"}), Sub(k) Assert.False(String.IsNullOrWhiteSpace(L(k)), k))
        ' Cpu_Count and Cpu_Pagesize are strings compared with numbers, so Visual Basic converts
        ' them numerically. 42 is the number of figure spans the page lays out.
        Assert.True(L.Count = 42 AndAlso L("Cpu_Count") >= 1 AndAlso L("Cpu_Pagesize") >= 4096 AndAlso L("Memory_Count") > 0 AndAlso L("Port") = "8080")
        ' MemTotal in /proc/meminfo is in kB, so dividing by 1024 gives MB. For example, 16384000
        ' kB gives 16000 MB.
        Dim Cpu = IO.File.ReadAllText("/proc/cpuinfo"), MemMB = CLng(Regex.Match(IO.File.ReadAllText("/proc/meminfo"), "MemTotal:\s*(\d+)").Groups(1).Value) / 1024
        ' The processor count is the number of lines that begin with "processor", and the level is
        ' the first "cpu family" figure. Both must equal what the page shows.
        Assert.Equal({Regex.Matches(Cpu, "^processor\s", RegexOptions.Multiline).Count.ToString(), Regex.Match(Cpu, "cpu family\s*:\s*(\d+)").Groups(1).Value}, {L("Cpu_Count"), L("Cpu_Level")})
        ' The page's figure is parsed culture-free and must lie within 0.01 MB of the /proc value.
        Assert.InRange(Double.Parse(L("Memory_Count"), Globalization.CultureInfo.InvariantCulture), MemMB - 0.01, MemMB + 0.01)
        ' The typed ProgID is echoed HTML-encoded inside the not-supported message, so "<" and ">"
        ' come back as entities.
        Assert.Contains("不支持组件&nbsp;&nbsp;No.Such&lt;Obj&gt;", B.PostBack("Admin_ServerInfo.aspx", Html, "ObjID", "No.Such<Obj>", "Submit1", "检测"))
        ' Win32_Processor through System.Management: Mono does not implement it, and the page alerts the message
        Assert.Contains("<script>alert('The method or operation is not implemented.')</script>", B.PostBack("Admin_ServerInfo.aspx", Html, "Button1", "查看CPU信息"))
    End Sub

    <Fact>
    Public Sub SysConfig_ShownFromTable_Saved_FrontCacheDropped()
        Dim B = Browser.Admin(), Front As New Browser(), Html = B.GetPage("Admin_SysConfig.aspx")
        ' OldName is kept so the finally block can put the site name back for the other tests.
        Dim OldName = Value(Html, "BBSName"), NewName = Unique("论坛")
        ' IsOpen starts on Radio2. Both saves post Radio2 so the open state never changes.
        Assert.Matches("value=""Radio2""[^>]*checked", Html)
        ' Front pages end their title with "- " and the site name, which makes FAQ.aspx a probe
        ' for the name the front end is using.
        Assert.Contains("- " & OldName & "</title>", Front.GetPage("FAQ.aspx"))
        Try
            Assert.Contains("设置成功", Submit(B, "Admin_SysConfig.aspx", "BBSName", NewName, "IsOpen", "Radio2", "Submit1", "保存设置"))
            Assert.Equal(NewName, Value(B.GetPage("Admin_SysConfig.aspx"), "BBSName"))
            ' The front browser sees the new name without a restart, which shows that saving drops
            ' the settings the front end holds.
            Assert.Contains("- " & NewName & "</title>", Front.GetPage("FAQ.aspx"))
        Finally
            ' Restores the name even when an assertion above failed.
            Submit(B, "Admin_SysConfig.aspx", "BBSName", OldName, "IsOpen", "Radio2", "Submit1", "保存设置")
        End Try
    End Sub

    <Fact>
    Public Sub SystemLog_ByTypeWithPaging_DeleteCheckedAndClear_KeepTwoDays_NothingCheckedRefused()
        ' A random nine-digit Tag makes this run's log lines distinct from earlier ones.
        Dim B = Browser.Admin(), Tag = New Random().Next(100000000, 999999999), Url = "Admin_SystemLog.aspx?LogType="
        For i = 0 To 20
            B.GetPage("Admin_Link.aspx?Action=Del&ID=" & (Tag + i))   ' logs "删除友情连接，原编号为N" (type 2)
        Next
        ' Twenty-one entries of type 2 are logged, newest first. The newest, Tag+20, is on page 1
        ' and the oldest, Tag, is not, so a page holds fewer than 21 entries and a Page=2 link
        ' must appear.
        Dim P1 = B.GetPage(Url & 2)
        Assert.True(P1.Contains("原编号为" & (Tag + 20) & "<") AndAlso Not P1.Contains("原编号为" & Tag & "<") AndAlso P1.Contains("Page=2&amp;LogType=2"))
        Assert.Contains("原编号为" & Tag & "<", B.GetPage(Url & "2&Page=2"))
        ' Type 1 lists a different kind of event, so none of these entries may show there.
        Assert.DoesNotContain("原编号为" & Tag, B.GetPage(Url & 1))
        ' Finds a log entry's row id, which is the first checkbox value after its text.
        Dim Id = Function(N As Integer) Regex.Match(P1, "原编号为" & (Tag + N) & "<.*?value='(\d+)'", Singleline).Groups(1).Value
        ' Old and Old2 are the two newest entries and Kept is the one before them. Listed
        ' refetches the type-2 list on each call.
        Dim Old = Id(20), Old2 = Id(19), Kept = Id(18), Listed = Function(I As String) B.GetPage(Url & 2).Contains("value='" & I & "'")
        ' Back-dates Old and Old2 by three days, past the two-day window the delete actions keep.
        Browser.RunSql("UPDATE [SystemLog] SET [AddTime] = '" & Now.AddDays(-3).ToString("yyyy-MM-dd HH:mm:ss") & "' WHERE [ID] IN (" & Old & ", " & Old2 & ")")
        ' Deleting with no checkbox ticked is refused with a request to pick events.
        Assert.Contains("请指定相关事件", B.PostBack(Url & 2, P1, "Submit", "删除"))
        ' Two "checkbox" pairs post both ids under one name. Only Old goes, because Kept is
        ' younger than two days.
        Assert.Contains("成功删除日志", B.PostBack(Url & 2, P1, "checkbox", Old, "checkbox", Kept, "Submit", "删除"))
        Assert.True(Not Listed(Old) AndAlso Listed(Old2) AndAlso Listed(Kept))   ' Kept, of the last two days, stays
        ' Clearing empties the type without any ticks, yet it too keeps what is under two days
        ' old: Old2 goes and Kept stays.
        Assert.Contains("成功删除日志", B.PostBack(Url & 2, P1, "Submit", "清空事件"))
        Assert.True(Not Listed(Old2) AndAlso Listed(Kept))
        ' A link name containing "<" must appear HTML-encoded in the type-2 log line for the added
        ' link.
        Dim Link = Unique("甲<乙")
        Submit(B, "Admin_Link.aspx?Action=Add", "LinkName", Link, "LinkURL", "http://x/", "Logo", "l.gif", "Introduce", "i", "Submit1", "添加")
        Assert.Contains("站名为：" & WebUtility.HtmlEncode(Link) & "<", B.GetPage(Url & 2))
    End Sub

    <Fact>
    Public Sub Boards_CategoriesWithCounts_AddAndDelete()
        Dim B = Browser.Admin(), Cat = Unique("分类"), Child = Unique("版块"), Url = "Admin_Board.aspx"
        ' ParentID 0 makes a category, and the child goes under the category's id.
        Dim CatID = AddBoard(B, 0, Cat), ChildID = AddBoard(B, CatID, Child)
        Dim Html = B.GetPage(Url)
        ' The category header shows its number of sub-boards, 1 here.
        Assert.Matches(Cat & "</span></b>（下属论坛：<span[^>]*>1<", Html)
        Assert.Matches("(?s)" & Cat & "</span>.*?" & Child, Html)
        ' The child is deleted together with its ParentID, after which the category's count falls
        ' back to 0.
        Assert.Contains("论坛删除成功", B.GetPage(Url & "?Action=Del&BoardID=" & ChildID & "&ParentID=" & CatID))
        Html = B.GetPage(Url)
        Assert.DoesNotContain(Child, Html)
        Assert.Matches(Cat & "</span></b>（下属论坛：<span[^>]*>0<", Html)
        ' The category can only go once it has no children. The next test shows it is refused
        ' while one remains.
        Assert.Contains("论坛删除成功", B.GetPage(Url & "?Action=Del&BoardID=" & CatID & "&ParentID=0"))
        Assert.DoesNotContain(Cat, B.GetPage(Url))
    End Sub

    <Fact>
    Public Sub BoardAdd_EmptyNameRefusedWithTheValidatorsMessage()
        Dim B = Browser.Admin(), Boards = B.GetPage("Admin_Board.aspx")
        ' An empty BoardName is posted while the rest of the form stays valid.
        Dim Html = Submit(B, "Admin_BoardAdd.aspx", "ParentID", "0", "BoardName", "", "Introduce", "i", "Button1", "添加论坛")
        ' The required-field validator's span must be visible, meaning it has no display:none, and
        ' carry its message.
        Assert.Matches("<span id=""Requiredfieldvalidator1""(?![^>]*display:none)[^>]*>请输入论坛名称</span>", Html)
        ' The whole board list must be byte-for-byte unchanged, which shows that nothing was
        ' added.
        Assert.Equal(Boards, B.GetPage("Admin_Board.aspx"))
    End Sub

    <Fact>
    Public Sub BoardClassSetting_SetsTheClassABoardTakes()
        ' A new board under board 1 starts in class 5, as the first check shows.
        Dim B = Browser.Admin(), Id = AddBoard(B, 1, Unique("版块"))
        ' Cuts the board's row from its BoardID input to the end of its class select.
        Dim Row = Function() Regex.Match(B.GetPage("Admin_BoardClassSetting.aspx"), "name='BoardID' value='" & Id & "'>.*?</select>", Singleline).Value
        Assert.Contains("<option value='5' selected>", Row())
        ' The action name "BoardSeting" is the one the page answers to.
        Assert.Contains("设置成功", B.Post("Admin_BoardClassSetting.aspx?action=BoardSeting", "BoardID", Id, "ClassID", "4", "submit", "设置"))
        ' Option 4 is selected and no later option in the row carries "selected", so only one
        ' class is chosen.
        Assert.Matches("(?s)<option value='4' selected>(?!.*selected)", Row())
    End Sub

    <Fact>
    Public Sub Links_ListAddBatchEditDelete()
        Dim B = Browser.Admin(), Name = Unique("链接")
        ' Cuts out the batch-edit form, whose inputs are numbered per row, for example LinkName3.
        Dim Form = Function() Regex.Match(B.GetPage("Admin_Link.aspx"), "action='Admin_Link.aspx\?action=SaveEdit'.*?</form>", Singleline).Value
        Assert.Contains("更新成功", Submit(B, "Admin_Link.aspx?Action=Add", "LinkName", Name, "LinkURL", "http://x/", "Logo", "l.gif", "Introduce", "i", "Submit1", "添加"))
        Dim I = Regex.Match(Form(), "LinkName(\d+)' size='30' value='" & Name).Groups(1).Value
        ' The whole form is posted back with two fields changed. The apostrophe in the
        ' introduction tests quoting through the save.
        Assert.Contains("批量更新成功", B.Post("Admin_Link.aspx?action=SaveEdit", Inputs(Form(), "LinkName" & I, Name & "x", "Introduce" & I, "i'2").ToArray()))
        ' Group 1 is the row id from the checkbox before the renamed row. ((?!LinkName).)* keeps
        ' the match inside that row up to its introduction, which the page shows as &#39;.
        Dim Row = Regex.Match(Form(), "value='(\d+)'></td><td class='forumrow'><b>名称：</b><input type='text' name='LinkName\d+' size='30' value='" & Name & "x'((?!LinkName).)*value='i&#39;2'")
        Assert.Contains("删除成功", B.GetPage("Admin_Link.aspx?Action=Del&id=" & Row.Groups(1).Value))
        Assert.DoesNotContain(Name, B.GetPage("Admin_Link.aspx"))
    End Sub

    <Fact>
    Public Sub BoardsAndLinks_UnknownManager_DeleteWithSubBoards_EmptyLinkField_RepeatedSerial_Refused()
        Dim B = Browser.Admin(), Name = Unique("版块"), Cat = Unique("分类")
        ' A manager list that names an unregistered user is refused, and the board is not created.
        Assert.Contains("还未注册或已被删除", Submit(B, "Admin_BoardAdd.aspx", "ParentID", "1", "BoardName", Name, "Introduce", "i", "Manager", "admin," & Unique("n"), "Button1", "添加论坛"))
        Assert.DoesNotContain(Name, B.GetPage("Admin_Board.aspx"))
        Dim CatID = AddBoard(B, 0, Cat)
        AddBoard(B, CatID, Name)
        ' A category that still has a sub-board cannot be deleted. Its count of 1 shows it was
        ' left intact.
        Assert.Contains("该论坛含有下属论坛", B.GetPage("Admin_Board.aspx?Action=Del&BoardID=" & CatID & "&ParentID=0"))
        Assert.Matches(Cat & "</span></b>（下属论坛：<span[^>]*>1<", B.GetPage("Admin_Board.aspx"))

        ' An empty Logo counts as incomplete link details and is refused.
        Assert.Contains("请输入完整友情连接信息", Submit(B, "Admin_Link.aspx?Action=Add", "LinkName", Name, "LinkURL", "http://x/", "Logo", "", "Introduce", "i", "Submit1", "添加"))
        ' Adds at least one link so the edit form has a row and an id field.
        Submit(B, "Admin_Link.aspx?Action=Add", "LinkName", Cat, "LinkURL", "http://x/", "Logo", "l.gif", "Introduce", "i", "Submit1", "添加")
        Dim List = B.GetPage("Admin_Link.aspx")
        ' Takes the batch form's inputs with row 0 renamed to Name. Because the save is refused,
        ' Name must never appear in the list.
        Dim F = Inputs(Regex.Match(List, "SaveEdit'.*?</form>", Singleline).Value, "LinkName0", Name)
        Dim Serial = F(F.IndexOf("id") + 1)
        ' Appending a second "id" pair equal to the first row's serial posts a repeated serial,
        ' which is refused. The list stays unchanged.
        Assert.Contains("发现相同的序号：" & Serial, B.Post("Admin_Link.aspx?action=SaveEdit", F.Concat({"id", Serial}).ToArray()))
        Assert.Equal(List, B.GetPage("Admin_Link.aspx"))
        ' Puts a non-digit serial in place of the first row's id, which the next post must refuse.
        F(F.IndexOf("id") + 1) = "一"
        Assert.Contains("序号只能是数字：一", B.Post("Admin_Link.aspx?action=SaveEdit", F.ToArray()))
        Assert.Equal(List, B.GetPage("Admin_Link.aspx"))
        Assert.DoesNotContain(Name, List)
    End Sub

    <Fact>
    Public Sub UserClasses_ListWithCounts_AddWithGrade_Edit_DeleteMovesMembersOff()
        Dim B = Browser.Admin(), Name = Unique("组"), MemberID As String = Nothing
        ' Group 1 is the class's member count and group 2 is its ClassID, both taken from the
        ' class list row after the name.
        Dim Row = Function(N As String) Regex.Match(B.GetPage("Admin_UserClass.aspx"), N & "</span></td>\s*<td[^>]*><span[^>]*>(\d+)</span>.*?ClassID=(\d+)", Singleline).Groups
        Assert.NotEqual("0", Row("注册会员")(1).Value)
        ' A new class starts with 0 members, and a grade of the same name is created for it, as
        ' the grade page check shows.
        Assert.Contains("用户组添加成功", Submit(B, "Admin_UserClass.aspx", "ClassName", Name, "AddUserClass", "添加用户组"))
        Dim Id = Row(Name)(2).Value, Url = "Admin_UserClass.aspx?Action=Edit&ClassID=" & Id
        Assert.Equal("0", Row(Name)(1).Value)
        Assert.Matches("value='" & Name & "'>.*?value='" & Id & "'", B.GetPage("Admin_UserGrade.aspx"))   ' its grade, in the class
        Assert.Equal(Name, Value(B.GetPage(Url), "ClassName"))
        ' Renames the class, turns off new topics (CanNewTopic 0) and sets SendMaxCount 9. All
        ' three are then read back from the edit page.
        Assert.Contains("修改成功", Submit(B, Url, "ClassName", Name & "x", "CanNewTopic", "0", "SendMaxCount", "9", "EditUserClass", "保存修改"))
        Dim Edit = B.GetPage(Url)
        Assert.Equal({Name & "x", "9"}, {Value(Edit, "ClassName"), Value(Edit, "SendMaxCount")})
        Assert.Contains("name=""CanNewTopic"" value=""0"" checked", Edit)
        NewMember(MemberID)
        ' Moving the new member into the class raises its count to 1.
        Submit(B, "Admin_UserEdit.aspx?UserID=" & MemberID, "ClassID", Id, "Submit1", "保存修改")
        Assert.Equal("1", Row(Name & "x")(1).Value)
        ' A class that has members can still be deleted.
        Assert.Contains("删除成功", B.GetPage("Admin_UserClass.aspx?Action=Del&ClassID=" & Id))
        Assert.DoesNotContain(Name, B.GetPage("Admin_UserClass.aspx"))
        ' The deleted class's member falls back to class 4, the option now selected on the
        ' member's edit page.
        Assert.Contains("selected=""selected"" value=""4""", B.GetPage("Admin_UserEdit.aspx?UserID=" & MemberID))
    End Sub

    <Fact>
    Public Sub UserGrades_ListWithCounts_AddBatchUpdateDelete()
        ' The apostrophe in the name tests quoting on add and on batch update.
        Dim B = Browser.Admin(), Name = Unique("等级") & "'s", Url = "Admin_UserGrade.aspx"
        ' WebUtility.HtmlEncode turns the apostrophe into &#39;, as the page shows it. Group 1 is
        ' the GradeID and group 2 is the row number used in field names.
        Dim Row = Function(N As String) Regex.Match(B.GetPage(Url), "value='(\d+)'><input name='GradeName(\d+)' type='text' size='13' value='" & WebUtility.HtmlEncode(N) & "'>.*?</tr>", Singleline)
        ' The seeded starting grade has at least one member.
        Assert.Matches("'Forumrow'>[1-9]\d*</td>", Row("新手上路").Value)
        Assert.Contains("添加成功", Submit(B, Url & "?Action=Add", "GradeName", Name, "GradeNum", "7", "GradePic", "l.gif", "UserMinPostNum", "50", "ClassID", "4", "Submit1", "添加等级"))
        Dim R = Row(Name), I = R.Groups(2).Value
        ' The new row shows 50 minimum posts, class 4 and a member count of 0.
        Assert.Matches("value='50'>.*value='4'>.*'Forumrow'>0</td>", R.Value)
        Dim Form = Regex.Match(B.GetPage(Url), "Action=Update'>.*?</form>", Singleline).Value
        ' Posts the whole update form with the new grade's name and minimum posts changed, to 60.
        Assert.Contains("资料成功", B.Post(Url & "?Action=Update", Inputs(Form, "GradeName" & I, Name & "x", "UserMinPostNum" & I, "60").ToArray()))
        Name = Name.Replace("'", "")   ' the batch update drops quotes
        Assert.Contains("value='60'", Row(Name & "x").Value)
        ' Deletes by the GradeID read before the update, which does not change.
        Assert.Contains("删除成功", B.GetPage(Url & "?Action=Del&GradeID=" & R.Groups(1).Value))
        Assert.DoesNotContain(Name, B.GetPage(Url))
    End Sub

    <Fact>
    Public Sub ClassesAndGrades_UsedNamesAndSystemOnesRefused()
        Dim B = Browser.Admin()
        ' A class name already used by a class is refused.
        Assert.Contains("用户组称为：注册会员 已经存在", Submit(B, "Admin_UserClass.aspx", "ClassName", "注册会员", "AddUserClass", "添加用户组"))
        ' A grade's name is refused for a class too, since each class gets a grade of its name.
        Assert.Contains("等级名称为：新手上路 已经存在", Submit(B, "Admin_UserClass.aspx", "ClassName", "新手上路", "AddUserClass", "添加用户组"))
        Assert.Contains("该等级名称已经存在", Submit(B, "Admin_UserGrade.aspx?Action=Add", "GradeName", "中级会员", "GradeNum", "7", "GradePic", "x", "UserMinPostNum", "1", "ClassID", "4", "Submit1", "添加等级"))
        ' Class 5 and grade 3 are system defaults that cannot be deleted. The last two checks show
        ' both are still listed.
        Assert.Contains("系统默认的用户组不允许删除", B.GetPage("Admin_UserClass.aspx?Action=Del&ClassID=5"))
        Assert.Contains("系统默认等级不能删除", B.GetPage("Admin_UserGrade.aspx?Action=Del&GradeID=3"))
        Assert.Contains(">游客<", B.GetPage("Admin_UserClass.aspx"))
        Assert.Contains("value='高级会员'", B.GetPage("Admin_UserGrade.aspx"))
    End Sub

    <Fact>
    Public Sub UserEdit_ShowsAndSavesAMember()
        Dim B = Browser.Admin(), Id As String = Nothing, City = Unique("城")
        Dim Name = NewMember(Id), Url = "Admin_UserEdit.aspx?UserID=" & Id
        Assert.Equal(Name, Value(B.GetPage(Url), "UserName"))
        ' Only City and Moneys change. Every other input goes back as shown.
        Assert.Contains("修改成功", Submit(B, Url, "City", City, "Moneys", "77", "Submit1", "保存修改"))
        Dim Html = B.GetPage(Url)
        ' Email is unchanged, so the fields posted back untouched keep their values.
        Assert.Equal({City, "77", Name & "@x.cn"}, {Value(Html, "City"), Value(Html, "Moneys"), Value(Html, "Email")})
    End Sub

    <Fact>
    Public Sub UserEdit_UnknownMemberRefused_PasswordChangedOnlyWhenTyped()
        Dim B = Browser.Admin(), Id As String = Nothing
        ' An id with no member behind it gets the not-found message.
        Assert.Contains("找不到用户或已被删除", B.GetPage("Admin_UserEdit.aspx?UserID=999999"))
        Dim Name = NewMember(Id), Url = "Admin_UserEdit.aspx?UserID=" & Id
        ' Signs in through the forum cookie. Config.aspx shows a link to the member's own profile
        ' only when the cookie's name and password match.
        Dim SignedIn = Function(Pass As String) Browser.Member(Name, Pass).GetPage("Config.aspx").Contains("UserInfo.aspx?UserName=" & Name & """><b>")
        ' An empty password must leave the old one in place.
        Submit(B, Url, "Password", "", "Answer", "", "Submit1", "保存修改")
        Assert.True(SignedIn("pw1234"))
        ' A typed password replaces the old one, so the old password stops working.
        Submit(B, Url, "Password", "new999", "Submit1", "保存修改")
        Assert.True(SignedIn("new999") AndAlso Not SignedIn("pw1234"))
    End Sub

    <Fact>
    Public Sub SendMessage_ToAGroup_InMembersInboxAndUnreadCount()
        Dim B = Browser.Admin(), Id As String = Nothing, Title = Unique("通知")
        Dim M = Browser.Member(NewMember(Id), "pw1234")
        ' Reads the unread count shown beside the messages link.
        Dim Unread = Function() CInt(Regex.Match(M.GetPage("Config.aspx"), "短消息\((\d+)\)").Groups(1).Value)
        Dim Before = Unread()
        ' SType 4 sends to a member group. The reply states how many received the message, which
        ' must be at least one.
        Assert.Matches("发送给&nbsp;[1-9]\d*&nbsp;个用户", Submit(B, "Admin_SendMessage.aspx", "SType", "4", "MessageTitle", Title, "Message", "c", "Submit4", "发送"))
        Assert.Contains(Title, M.GetPage("Message.aspx?Action=Inbox"))
        ' Exactly one more unread message. Nothing else writes to this member at the same time
        ' because test parallelization is off.
        Assert.Equal(Before + 1, Unread())
    End Sub

    <Fact>
    Public Sub SendMessage_DeleteBySenderReceiverAgeAndKeyword()
        Dim B = Browser.Admin(), Id As String = Nothing, T0 = Unique("丁"), T1 = Unique("甲"), T2 = Unique("乙"), T3 = Unique("丙"), Body = Unique("内容")
        Dim Name = NewMember(Id), M = Browser.Member(Name, "pw1234")
        Dim Post = Function(F As String()) Submit(B, "Admin_SendMessage.aspx", F)
        Dim Send = Sub(T As String, C As String) Post({"SType", "4", "MessageTitle", T, "Message", C, "Submit4", "发送"})
        Dim Inbox = Function() M.GetPage("Message.aspx?Action=Inbox")
        Send(T0, "c") : Send(T1, "c") : Send(T2, Body) : Send(T3, "c")
        ' Back-dates only T0 by eight days, so only it is older than the seven-day cut.
        Browser.RunSql("UPDATE [UserMessage] SET [SendTime] = '" & Now.AddDays(-8).ToString("yyyy-MM-dd HH:mm:ss") & "' WHERE [Title] = N'" & T0 & "'")
        Assert.Matches("操作删除[1-9]\d*条", Post({"DelDate", "7", "IsRead", "on", "Submit2", "删除"}))   ' older than a week, read or not: T0 only
        ' SelType 2 searches message bodies, so only T2, whose body is Body, goes. SelType 1 on
        ' the next line matches titles and removes T3.
        Assert.Matches("操作删除[1-9]\d*条", Post({"KeyWord", Body, "SelType", "2", "Submit3", "删除"}))
        Assert.Matches("操作删除[1-9]\d*条", Post({"KeyWord", T3, "SelType", "1", "Submit3", "删除"}))
        Dim Html = Inbox()
        ' T1 alone survives the three targeted deletions.
        Assert.True(Html.Contains(T1) AndAlso Not Html.Contains(T0) AndAlso Not Html.Contains(T2) AndAlso Not Html.Contains(T3))
        ' SendType 1 deletes every message of that receiver, which takes T1 with it.
        Assert.Matches("成功删除" & Name & "所有的短信共[1-9]\d*条", Post({"UserName", Name, "SendType", "1", "Submit1", "删除"}))
        Assert.DoesNotContain(T1, Inbox())
        Send(T1, "c")
        ' SendType 0 deletes by sender. Every admin message is sent as 系统管理员, so the re-sent T1
        ' goes too.
        Assert.Matches("成功删除系统管理员发送的短信共[1-9]\d*条", Post({"UserName", "系统管理员", "SendType", "0", "Submit1", "删除"}))
        Assert.DoesNotContain(T1, Inbox())
    End Sub

    <Fact>
    Public Sub Database_Compress_BackupToThePathShown_ExistingFileRefused()
        ' Typed names a file that does not exist yet, in the same folder as the page's default.
        Dim B = Browser.Admin(), Url = "Admin_Database.aspx?Action=BackupData", Typed = "D:/DataBak/BBS/" & Unique("t") & ".bak"
        Assert.Contains("数据库压缩成功", Submit(B, "Admin_Database.aspx?Action=CompressData", "Submit1", "压缩数据库"))
        ' On this Unix host "D:/DataBak/..." is not a rooted path, so Combine places it under
        ' RunDir, which is where the server writes it.
        Dim Html = B.GetPage(Url), File = IO.Path.Combine(RunDir, Typed)
        Assert.Matches("^D:/DataBak/BBS/\d{12,14}\.bak$", Value(Html, "txtpath"))   ' shown, and the admin may type another
        Try
            ' The confirmation echoes the typed path rather than the default, and the file must
            ' exist and be non-empty.
            Assert.Contains("您备份的数据库在服务器上的路径为" & Typed, B.PostBack(Url, Html, "txtpath", Typed, "Submit3", "备份数据库"))
            Assert.True(New IO.FileInfo(File).Length > 0)
            ' Posts the same path again and expects a refusal with no success message, so an
            ' existing backup is never overwritten.
            Dim Again = B.PostBack(Url, Html, "txtpath", Typed, "Submit3", "备份数据库")
            Assert.True(Again.Contains("此备份文件已经存在") AndAlso Not Again.Contains("备份数据库成功"), Again)
        Finally
            ' Removes the backup even when an assertion failed.
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub Templates_NewCloneRenameSetDefaultDelete()
        Dim B = Browser.Admin(), Name = Unique("模板"), Page = "Admin_Template.aspx"
        ' Group 1 is the template id and group 2 is the mark in the default column, √ for the
        ' default and × for the others.
        Dim Row = Function(N As String) Regex.Match(B.GetPage(Page), ">(\d+)</td>\s*<td[^>]*>&nbsp;<span[^>]*>" & N & "</span></td>\s*<td[^>]*><span[^>]*>(.)<").Groups
        Assert.Equal({"1", "√"}, {Row("默认模板")(1).Value, Row("默认模板")(2).Value})
        Assert.Contains("新模板创建成功", Submit(B, Page, "New_TemplateName", Name, "Submit1", "新建"))
        Dim Id = Row(Name)(1).Value
        ' Clones template 1 into the new one so it has every page the front end draws.
        Assert.Contains("模板克隆成功", Submit(B, Page, "OldID", "1", "NewID", Id, "Submit2", "克隆"))
        Assert.Contains("模板名修改成功", Submit(B, Page, "Edit_ID", Id, "Edit_TemplateName", Name & "x", "Submit4", "修改"))
        Try
            ' Setting the new template as default moves the √ to it and × to template 1.
            Assert.Contains("成功设置模认模版", Submit(B, Page, "Default_ID", Id, "Submit3", "设为默认"))
            Assert.Equal({"√", "×"}, {Row(Name & "x")(2).Value, Row("默认模板")(2).Value})
            ' The front FAQ still shows its question text while drawn from the clone.
            Assert.Contains("怎样注册？", New Browser().GetPage("FAQ.aspx"))   ' the front pages, drawn from the copy
        Finally
            ' Template 1 is set back as default before deleting, because the template in use
            ' cannot be deleted.
            Submit(B, Page, "Default_ID", "1", "Submit3", "设为默认")
        End Try
        Assert.Contains("成功删除模版", B.GetPage(Page & "?Action=Del&ID=" & Id))
        Assert.DoesNotContain(Name, B.GetPage(Page))
    End Sub

    <Fact>
    Public Sub Templates_SameCloneAndDefaultDeleteRefused()
        Dim B = Browser.Admin(), Page = "Admin_Template.aspx"
        ' A clone with the same source and target is refused.
        Assert.Contains("目标模板和源模板不能相同", Submit(B, Page, "OldID", "1", "NewID", "1", "Submit2", "克隆"))
        ' The template in use cannot be deleted, and template 1 stays listed as the default.
        Assert.Contains("此模版是正在使用中", B.GetPage(Page & "?Action=Del&ID=1"))
        Assert.Matches(">1</td>\s*<td[^>]*>&nbsp;<span[^>]*>默认模板</span></td>\s*<td[^>]*><span[^>]*>√<", B.GetPage(Page))
    End Sub
End Class
