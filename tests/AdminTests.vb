Imports Xunit
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>The admin pages through the started forum: one test a job of the admin menu, then the rules they rest on.</summary>
Public Class AdminTests
    Private Const Denied As String = "本页面为管理员专用"

    Private Shared Function U(ByVal Prefix As String) As String
        Return Prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Name/value pairs of the text and hidden inputs in Html (no __ fields), Overrides (name, value, ...) replacing or added.</summary>
    Private Shared Function Inputs(ByVal Html As String, ParamArray Extra() As String) As String()
        Dim Pairs As New List(Of String)
        For Each m As Match In Regex.Matches(Html, "<input[^>]*>", RegexOptions.IgnoreCase)
            Dim Name = Regex.Match(m.Value, "name=['""]([^'""]*)['""]", RegexOptions.IgnoreCase).Groups(1).Value
            If Name = "" OrElse Name.StartsWith("__") OrElse Regex.IsMatch(m.Value, "type=['""]?(submit|radio|checkbox|password)", RegexOptions.IgnoreCase) Then Continue For
            Pairs.Add(Name)
            Pairs.Add(WebUtility.HtmlDecode(Regex.Match(m.Value, "value=['""]([^'""]*)['""]", RegexOptions.IgnoreCase).Groups(1).Value))
        Next
        For i = 0 To Extra.Length - 2 Step 2
            Dim k = Pairs.IndexOf(Extra(i))
            If k >= 0 AndAlso k Mod 2 = 0 Then Pairs(k + 1) = Extra(i + 1) Else Pairs.AddRange({Extra(i), Extra(i + 1)})
        Next
        Return Pairs.ToArray()
    End Function

    ''' <summary>Opens Path and posts its form back with the fields F.</summary>
    Private Shared Function Submit(ByVal B As Browser, ByVal Path As String, ParamArray F() As String) As String
        Return B.PostBack(Path, B.GetPage(Path), F)
    End Function

    ''' <summary>The value of the input named Name.</summary>
    Private Shared Function Value(ByVal Html As String, ByVal Name As String) As String
        Dim Pairs = Inputs(Html)
        Dim k = Array.IndexOf(Pairs, Name)
        Return If(k >= 0, Pairs(k + 1), Nothing)
    End Function

    ''' <summary>The text of the label (span) with id Id.</summary>
    Private Shared Function Label(ByVal Html As String, ByVal Id As String) As String
        Return Regex.Match(Html, "<span[^>]*id=""" & Id & """[^>]*>([^<]*(<[^/][^>]*>[^<]*(</[^>]*>)?)*)</span>").Groups(1).Value
    End Function

    ''' <summary>Adds a board under ParentID through Admin_BoardAdd and returns its BoardID as listed by Admin_Board.</summary>
    Private Shared Function AddBoard(ByVal B As Browser, ByVal ParentID As Integer, ByVal Name As String, Optional ByVal Manager As String = "") As Integer
        Dim Html = B.PostBack("Admin_BoardAdd.aspx", B.GetPage("Admin_BoardAdd.aspx"), "ParentID", CStr(ParentID), "BoardName", Name,
                              "Introduce", "intro " & Name, "Manager", Manager, "BoardImg", "", "Button1", "添加论坛")
        Assert.Contains("论坛添加成功", Html)
        Return CInt(Regex.Match(B.GetPage("Admin_Board.aspx"), Regex.Escape(Name) & "</span>.*?BoardID=(\d+)", RegexOptions.Singleline).Groups(1).Value)
    End Function

    <Fact>
    Public Sub SignIn_OpensEveryMenuPage_SignedOutOrUnlistedNumberShowsError()
        Dim Anon As New Browser()
        For Each P In {"Admin_ServerInfo.aspx", "Admin_SysConfig.aspx", "Admin_SystemLog.aspx", "Admin_Board.aspx", "Admin_BoardAdd.aspx",
                       "Admin_BoardClassSetting.aspx", "Admin_Link.aspx", "Admin_UserClass.aspx", "Admin_UserGrade.aspx",
                       "Admin_UserEdit.aspx?UserID=2", "Admin_SendMessage.aspx", "Admin_Database.aspx?Action=BackupData", "Admin_Template.aspx"}
            Assert.Contains(Denied, Anon.GetPage(P))
        Next
        Dim Wrong As New Browser()
        Assert.Contains("用户名或密码错误", Wrong.PostBack("admin_login.aspx", Wrong.GetPage("admin_login.aspx"), "AdminName", "admin", "Password", "admin8889", "Submit1", "登录"))
        Assert.Contains(Denied, Wrong.GetPage("Admin_Board.aspx"))

        Dim B = Browser.Admin()
        Assert.EndsWith("Admin_Index.aspx", B.LastUrl)
        Dim Links = Regex.Matches(B.GetPage("Admin_Left.aspx"), "href=""([^""]+\.aspx[^""]*)""").Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToList()
        Assert.True(Links.Count >= 14)
        Links.Add("Admin_UserEdit.aspx?UserID=2")
        For Each P In Links
            Dim Html = B.GetPage(P)
            Assert.True(B.LastStatus = HttpStatusCode.OK AndAlso Not Html.Contains("错误信息") AndAlso Html.Contains("</html>"), P & ": " & Html)
        Next
        ' Admin_Database without an Action asks for number 0, which no Authority holds.
        Assert.Contains(Denied, B.GetPage("Admin_Database.aspx"))
    End Sub

    <Fact>
    Public Sub ServerInfo_FillsEveryFigure_ChecksTypedProgID_CpuButton()
        Dim B = Browser.Admin()
        Dim Html = B.GetPage("Admin_ServerInfo.aspx")
        For Each Id In {"MachineName", "Serv_Name", "IP", "Port", "EnglishName", "Net_Version", "Ser_Time", "Ser_area", "IE", "IIS", "TickCount",
                        "Ser_TimeOut", "Lj_Dir", "Su_PATH", "Exec_PATH", "SystemRoot", "ProgramFiles", "Cpu_Count", "Cpu_Type", "Cpu_Level",
                        "Cpu_OEMID", "Cpu_Pagesize", "Memory_OnUse", "Memory_Count", "Memory_CanUse", "Memory_J_Count", "Memory_J_Can",
                        "Memory_Su", "Memory_Su_CanUse", "Access", "FSO", "Jmail", "CDONTS", "AspEmail", "SmtpMail", "LyfUpload",
                        "AspUpload", "AspCN", "UseMonery", "UseTime"}
            Assert.False(String.IsNullOrWhiteSpace(Label(Html, Id)), Id)
        Next
        Assert.True(CInt(Label(Html, "Cpu_Count")) >= 1 AndAlso CInt(Label(Html, "Cpu_Pagesize")) >= 4096)
        Assert.True(CDbl(Label(Html, "Memory_Count")) > 0 AndAlso CDbl(Label(Html, "Memory_CanUse")) > 0)
        Assert.Equal("8080", Label(Html, "Port"))

        Dim Check = B.PostBack("Admin_ServerInfo.aspx", Html, "ObjID", "No.Such<Obj>", "Submit1", "检测")
        Assert.Contains("检测结果：不支持组件&nbsp;&nbsp;No.Such&lt;Obj&gt;", Check)
        Dim Cpu = B.PostBack("Admin_ServerInfo.aspx", Html, "ObjID", "", "Button1", "查看CPU信息")
        Assert.Contains("<script>alert('", Cpu)
        Assert.Contains("</html>", Cpu)
    End Sub

    <Fact>
    Public Sub SysConfig_ShownFromTable_Saved_FrontCacheDropped()
        Dim B = Browser.Admin()
        Dim Html = B.GetPage("Admin_SysConfig.aspx")
        Dim OldName = Value(Html, "BBSName")
        Assert.False(String.IsNullOrEmpty(OldName))
        Assert.Matches("value=""Radio2""[^>]*checked", Html)
        Dim Front As New Browser()
        Assert.Contains(OldName, Front.GetPage("FAQ.aspx"))
        Dim NewName = U("论坛")
        Try
            Assert.Contains("论坛环境变量设置成功", B.PostBack("Admin_SysConfig.aspx", Html, Inputs(Html, "BBSName", NewName, "IsOpen", "Radio2", "Submit1", "保存设置")))
            Assert.Equal(NewName, Value(B.GetPage("Admin_SysConfig.aspx"), "BBSName"))
            Assert.Contains(NewName, Front.GetPage("FAQ.aspx"))
        Finally
            Html = B.GetPage("Admin_SysConfig.aspx")
            B.PostBack("Admin_SysConfig.aspx", Html, Inputs(Html, "BBSName", OldName, "IsOpen", "Radio2", "Submit1", "保存设置"))
        End Try
    End Sub

    <Fact>
    Public Sub SystemLog_ListsByTypeWithPaging_DeletesCheckedAndClears()
        Dim B = Browser.Admin()
        Dim Tag = New Random().Next(100000000, 999999999)
        For i = 0 To 20
            B.GetPage("Admin_Link.aspx?Action=Del&ID=" & (Tag + i))   ' each logs "删除友情连接，原编号为N"
        Next
        Dim P1 = B.GetPage("Admin_SystemLog.aspx?LogType=2")
        Assert.Contains("原编号为" & (Tag + 20) & "<", P1)
        Assert.DoesNotContain("原编号为" & Tag & "<", P1)
        Assert.Matches("Page=2&(amp;)?LogType=2", P1)
        Assert.Contains("原编号为" & Tag & "<", B.GetPage("Admin_SystemLog.aspx?Page=2&LogType=2"))
        Assert.DoesNotContain("原编号为" & Tag, B.GetPage("Admin_SystemLog.aspx?LogType=1"))

        Dim Id = Regex.Match(P1, "原编号为" & (Tag + 20) & "<.*?value='(\d+)'", RegexOptions.Singleline).Groups(1).Value
        Assert.Contains("成功删除日志", B.PostBack("Admin_SystemLog.aspx?LogType=2", P1, "checkbox", Id, "Submit", "删除"))
        Assert.Contains("成功删除日志", B.PostBack("Admin_SystemLog.aspx?LogType=2", P1, "Submit", "清空事件"))
        Assert.Contains("请指定相关事件", B.PostBack("Admin_SystemLog.aspx?LogType=2", P1, "Submit", "删除"))
        ' entries of the last two days stay, checked or not
        Assert.Contains("value='" & Id & "'", B.GetPage("Admin_SystemLog.aspx?LogType=2"))
    End Sub

    <Fact>
    Public Sub Boards_ListsCategoriesWithCounts_AddsAndDeletes()
        Dim B = Browser.Admin()
        Dim Cat = U("分类"), Child = U("版块")
        Dim CatID = AddBoard(B, 0, Cat)
        Dim ChildID = AddBoard(B, CatID, Child, "admin")
        Dim Html = B.GetPage("Admin_Board.aspx")
        Assert.Matches(Regex.Escape(Cat) & "</span></b>（下属论坛：<span[^>]*>1</span>", Html)
        Assert.Matches(Regex.Escape(Child) & "</span>.*?Action=Del&(amp;)?BoardID=" & ChildID & "&(amp;)?ParentID=" & CatID, Html)
        Assert.Contains("论坛删除成功", B.GetPage("Admin_Board.aspx?Action=Del&BoardID=" & ChildID & "&ParentID=" & CatID))
        Html = B.GetPage("Admin_Board.aspx")
        Assert.DoesNotContain(Child, Html)
        Assert.Matches(Regex.Escape(Cat) & "</span></b>（下属论坛：<span[^>]*>0</span>", Html)
        Assert.Contains("论坛删除成功", B.GetPage("Admin_Board.aspx?Action=Del&BoardID=" & CatID & "&ParentID=0"))
        Assert.DoesNotContain(Cat, B.GetPage("Admin_Board.aspx"))
    End Sub

    <Fact>
    Public Sub Boards_UnknownManagerRefused_DeleteRefusedWhileSubBoards()
        Dim B = Browser.Admin()
        Dim Name = U("版块")
        Dim Html = B.PostBack("Admin_BoardAdd.aspx", B.GetPage("Admin_BoardAdd.aspx"), "ParentID", "1", "BoardName", Name, "Introduce", "x",
                              "Manager", "admin," & U("nobody"), "BoardImg", "", "Button1", "添加论坛")
        Assert.Contains("还未注册或已被删除", Html)
        Dim Cat = U("分类")
        Dim CatID = AddBoard(B, 0, Cat)
        Dim ChildID = AddBoard(B, CatID, Name)
        Assert.Contains("该论坛含有下属论坛", B.GetPage("Admin_Board.aspx?Action=Del&BoardID=" & CatID & "&ParentID=0"))
        Assert.Contains(Cat, B.GetPage("Admin_Board.aspx"))
    End Sub

    <Fact>
    Public Sub BoardClassSetting_SetsTheClassABoardTakes()
        Dim B = Browser.Admin()
        Dim Id = AddBoard(B, 1, U("版块"))
        Dim Row = Function() Regex.Match(B.GetPage("Admin_BoardClassSetting.aspx"), "name='BoardID' value='" & Id & "'>.*?</select>", RegexOptions.Singleline).Value
        Assert.Contains("<option value='5' selected>", Row())
        Assert.Contains("论坛用户权限管理设置成功", B.Post("Admin_BoardClassSetting.aspx?action=BoardSeting", "BoardID", CStr(Id), "ClassID", "4", "submit", "设置"))
        Assert.Contains("<option value='4' selected>", Row())
        Assert.DoesNotContain("<option value='5' selected>", Row())
    End Sub

    <Fact>
    Public Sub Links_ListAddBatchEditDelete()
        Dim B = Browser.Admin()
        Dim Name = U("链接")
        Dim Add = B.GetPage("Admin_Link.aspx?Action=Add")
        Assert.Contains("更新成功", B.PostBack("Admin_Link.aspx?Action=Add", Add, "LinkName", Name, "LinkURL", "http://x/", "Logo", "l.gif", "Introduce", "i", "Submit1", "添加"))
        Dim List = B.GetPage("Admin_Link.aspx")
        Dim I = Regex.Match(List, "name='LinkName(\d+)' size='30' value='" & Name & "'").Groups(1).Value
        Dim Form = Regex.Match(List, "action='Admin_Link.aspx\?action=SaveEdit'.*?</form>", RegexOptions.Singleline).Value
        Assert.Contains("友情连接批量更新成功", B.Post("Admin_Link.aspx?action=SaveEdit", Inputs(Form, "LinkName" & I, Name & "x", "Introduce" & I, "intro2")))
        List = B.GetPage("Admin_Link.aspx")
        Dim Id = Regex.Match(List, "value='(\d+)'></td><td class='forumrow'><b>名称：</b><input type='text' name='LinkName(\d+)' size='30' value='" & Name & "x'").Groups(1).Value
        Assert.NotEqual("", Id)
        Assert.Contains("value='intro2'", List)
        Assert.Contains("删除成功", B.GetPage("Admin_Link.aspx?Action=Del&id=" & Id))
        Assert.DoesNotContain(Name, B.GetPage("Admin_Link.aspx"))
    End Sub

    <Fact>
    Public Sub Links_EmptyFieldAndRepeatedSerialRefused()
        Dim B = Browser.Admin()
        Dim Name = U("链接")
        Dim Add = B.GetPage("Admin_Link.aspx?Action=Add")
        Assert.Contains("请输入完整友情连接信息", B.PostBack("Admin_Link.aspx?Action=Add", Add, "LinkName", Name, "LinkURL", "http://x/", "Logo", "", "Introduce", "i", "Submit1", "添加"))
        Assert.DoesNotContain(Name, B.GetPage("Admin_Link.aspx"))
        B.PostBack("Admin_Link.aspx?Action=Add", Add, "LinkName", Name, "LinkURL", "http://x/", "Logo", "l.gif", "Introduce", "i", "Submit1", "添加")
        Dim List = B.GetPage("Admin_Link.aspx")
        Dim Fields = Inputs(Regex.Match(List, "action='Admin_Link.aspx\?action=SaveEdit'.*?</form>", RegexOptions.Singleline).Value, "LinkName0", U("改"))
        Dim Serial = Fields(Array.IndexOf(Fields, "id") + 1)
        Assert.Contains("发现相同的序号：" & Serial, B.Post("Admin_Link.aspx?action=SaveEdit", Fields.Concat({"id", Serial}).ToArray()))
        Assert.Equal(List, B.GetPage("Admin_Link.aspx"))
    End Sub

    <Fact>
    Public Sub UserClasses_ListAddEditDelete()
        Dim B = Browser.Admin()
        Dim Name = U("组")
        Dim Html = B.GetPage("Admin_UserClass.aspx")
        Assert.Matches("注册会员</span></td>\s*<td[^>]*><span[^>]*>[1-9]\d*</span>", Html)
        Assert.Contains("用户组添加成功", B.PostBack("Admin_UserClass.aspx", Html, Inputs(Html, "ClassName", Name, "AddUserClass", "添加用户组")))
        Html = B.GetPage("Admin_UserClass.aspx")
        Assert.Matches(Regex.Escape(Name) & "</span></td>\s*<td[^>]*><span[^>]*>0</span>", Html)
        Dim Id = Regex.Match(Html, Regex.Escape(Name) & "</span>.*?ClassID=(\d+)", RegexOptions.Singleline).Groups(1).Value
        Assert.Contains("value='" & Name & "'", B.GetPage("Admin_UserGrade.aspx"))

        Dim Url = "Admin_UserClass.aspx?Action=Edit&ClassID=" & Id
        Dim Edit = B.GetPage(Url)
        Assert.Equal(Name, Value(Edit, "ClassName"))
        Assert.Contains("用户组修改成功", B.PostBack(Url, Edit, Inputs(Edit, "ClassName", Name & "x", "CanNewTopic", "0", "SendMaxCount", "9", "EditUserClass", "保存修改")))
        Edit = B.GetPage(Url)
        Assert.Equal(Name & "x", Value(Edit, "ClassName"))
        Assert.Equal("9", Value(Edit, "SendMaxCount"))
        Assert.Matches("name=""CanNewTopic"" value=""0"" checked", Edit)
        Assert.Contains("用户组删除成功", B.GetPage("Admin_UserClass.aspx?Action=Del&ClassID=" & Id))
        Assert.DoesNotContain(Name, B.GetPage("Admin_UserClass.aspx"))
    End Sub

    <Fact>
    Public Sub UserClasses_UsedNamesAndSystemClassesRefused_MembersMovedOffBeforeDelete()
        Dim B = Browser.Admin()
        Dim Html = B.GetPage("Admin_UserClass.aspx")
        Assert.Contains("用户组称为：注册会员 已经存在", B.PostBack("Admin_UserClass.aspx", Html, Inputs(Html, "ClassName", "注册会员", "AddUserClass", "添加用户组")))
        Assert.Contains("等级名称为：新手上路 已经存在", B.PostBack("Admin_UserClass.aspx", Html, Inputs(Html, "ClassName", "新手上路", "AddUserClass", "添加用户组")))
        For Each Id In {1, 4, 5}
            Assert.Contains("系统默认的用户组不允许删除", B.GetPage("Admin_UserClass.aspx?Action=Del&ClassID=" & Id))
        Next
        Assert.Contains("游客", B.GetPage("Admin_UserClass.aspx"))

        ' member "test" (class 4, grade 1) is put into a new class, which is then deleted: he is back in class 4
        Dim Name = U("组")
        B.PostBack("Admin_UserClass.aspx", Html, Inputs(Html, "ClassName", Name, "AddUserClass", "添加用户组"))
        Dim ClassID = Regex.Match(B.GetPage("Admin_UserClass.aspx"), Regex.Escape(Name) & "</span>.*?ClassID=(\d+)", RegexOptions.Singleline).Groups(1).Value
        Dim Edit = B.GetPage("Admin_UserEdit.aspx?UserID=2")
        B.PostBack("Admin_UserEdit.aspx?UserID=2", Edit, Inputs(Edit, "ClassID", ClassID, "Submit1", "保存修改"))
        Assert.Matches(Regex.Escape(Name) & "</span></td>\s*<td[^>]*><span[^>]*>1</span>", B.GetPage("Admin_UserClass.aspx"))
        Assert.Contains("用户组删除成功", B.GetPage("Admin_UserClass.aspx?Action=Del&ClassID=" & ClassID))
        Assert.Matches("<option selected=""selected"" value=""4"">", B.GetPage("Admin_UserEdit.aspx?UserID=2"))
    End Sub

    <Fact>
    Public Sub UserGrades_ListAddBatchUpdateDelete()
        Dim B = Browser.Admin()
        Dim Name = U("等级")
        Dim Add = B.GetPage("Admin_UserGrade.aspx?Action=Add")
        Assert.Contains("用户等级添加成功", B.PostBack("Admin_UserGrade.aspx?Action=Add", Add, "GradeName", Name, "GradeNum", "7", "GradePic", "level7.gif",
                                                     "UserMinPostNum", "50", "ClassID", "4", "Submit1", "添加等级"))
        Dim List = B.GetPage("Admin_UserGrade.aspx")
        Assert.Matches("value='1'><input name='GradeName\d+'.*?<td class='Forumrow'>[1-9]\d*</td>", List)
        Dim Row = Regex.Match(List, "value='(\d+)'><input name='GradeName(\d+)' type='text' size='13' value='" & Name & "'>.*?</tr>", RegexOptions.Singleline)
        Assert.Contains("value='50'", Row.Value)
        Assert.Contains("<td class='Forumrow'>0</td>", Row.Value)
        Dim Form = Regex.Match(List, "action='Admin_UserGrade.aspx\?Action=Update'>.*?</form>", RegexOptions.Singleline).Value
        Dim I = Row.Groups(2).Value
        Assert.Contains("批量更新用户组（等级）资料成功", B.Post("Admin_UserGrade.aspx?Action=Update", Inputs(Form, "GradeName" & I, Name & "x", "UserMinPostNum" & I, "60")))
        Row = Regex.Match(B.GetPage("Admin_UserGrade.aspx"), "value='" & Name & "x'>.*?</tr>", RegexOptions.Singleline)
        Assert.Contains("value='60'", Row.Value)
        Assert.Contains("用户组删除成功", B.GetPage("Admin_UserGrade.aspx?Action=Del&GradeID=" & Regex.Match(Row.Value, "GradeID=(\d+)").Groups(1).Value))
        Assert.DoesNotContain(Name, B.GetPage("Admin_UserGrade.aspx"))
    End Sub

    <Fact>
    Public Sub UserGrades_UsedNameNonNumericAndSystemGradesRefused()
        Dim B = Browser.Admin()
        Dim Add = B.GetPage("Admin_UserGrade.aspx?Action=Add")
        Assert.Contains("该等级名称已经存在", B.PostBack("Admin_UserGrade.aspx?Action=Add", Add, "GradeName", "中级会员", "GradeNum", "7", "GradePic", "x.gif", "UserMinPostNum", "1", "ClassID", "4", "Submit1", "添加等级"))
        Dim Name = U("等级")
        Assert.Contains("等级序号只能是数字", B.PostBack("Admin_UserGrade.aspx?Action=Add", Add, "GradeName", Name, "GradeNum", "x", "GradePic", "x.gif", "UserMinPostNum", "1", "ClassID", "4", "Submit1", "添加等级"))
        For Each Id In {1, 2, 3}
            Assert.Contains("系统默认等级不能删除", B.GetPage("Admin_UserGrade.aspx?Action=Del&GradeID=" & Id))
        Next
        Dim List = B.GetPage("Admin_UserGrade.aspx")
        Assert.DoesNotContain(Name, List)
        Assert.Contains("value='高级会员'", List)
    End Sub

    <Fact>
    Public Sub UserEdit_ShowsAndSavesAMember()
        Dim B = Browser.Admin()
        Dim Html = B.GetPage("Admin_UserEdit.aspx?UserID=2")
        Assert.Equal("test", Value(Html, "UserName"))
        Assert.Equal("test@localhost", Value(Html, "Email"))
        Dim City = U("城")
        Assert.Contains("用户信息修改成功", B.PostBack("Admin_UserEdit.aspx?UserID=2", Html, Inputs(Html, "City", City, "Moneys", "77", "Submit1", "保存修改")))
        Html = B.GetPage("Admin_UserEdit.aspx?UserID=2")
        Assert.Equal(City, Value(Html, "City"))
        Assert.Equal("77", Value(Html, "Moneys"))
        Assert.Equal("test@localhost", Value(Html, "Email"))
    End Sub

    <Fact>
    Public Sub UserEdit_UnknownMemberRefused_PasswordChangedOnlyWhenTyped()
        Dim B = Browser.Admin()
        Assert.Contains("找不到用户或已被删除", B.GetPage("Admin_UserEdit.aspx?UserID=999999"))
        Dim SignedIn = Function(Pass As String) Browser.Member("test", Pass).GetPage("Config.aspx").Contains("test")
        Assert.True(SignedIn("test888"))
        Dim Html = B.GetPage("Admin_UserEdit.aspx?UserID=2")
        B.PostBack("Admin_UserEdit.aspx?UserID=2", Html, Inputs(Html, "Password", "", "Answer", "", "Submit1", "保存修改"))
        Assert.True(SignedIn("test888"))
        Try
            B.PostBack("Admin_UserEdit.aspx?UserID=2", Html, Inputs(Html, "Password", "new999", "Submit1", "保存修改"))
            Assert.True(SignedIn("new999"))
            Assert.False(SignedIn("test888"))
        Finally
            B.PostBack("Admin_UserEdit.aspx?UserID=2", Html, Inputs(Html, "Password", "test888", "Submit1", "保存修改"))
        End Try
        Assert.True(SignedIn("test888"))
    End Sub

    <Fact>
    Public Sub SendMessage_ToAGroup_MembersReceiveIt_DeleteByKeyword()
        Dim B = Browser.Admin()
        Dim Title = U("通知"), Body = U("内容")
        Dim Html = B.GetPage("Admin_SendMessage.aspx")
        Dim M = Browser.Member("test", "test888")
        Dim Before = M.GetPage("Message.aspx?Action=Inbox")
        Assert.Matches("本次共发送给&nbsp;[1-9]\d*&nbsp;个用户", B.PostBack("Admin_SendMessage.aspx", Html, "SType", "4", "MessageTitle", Title, "Message", Body, "Submit4", "发送"))
        Dim Inbox = M.GetPage("Message.aspx?Action=Inbox")
        Assert.Contains(Title, Inbox)
        Assert.Matches("操作删除[1-9]\d*条论坛短信成功", B.PostBack("Admin_SendMessage.aspx", Html, "KeyWord", Title, "SelType", "1", "Submit3", "删除"))
        Assert.DoesNotContain(Title, M.GetPage("Message.aspx?Action=Inbox"))
    End Sub
    <Fact>
    Public Sub SendMessage_DeleteBySenderReceiverAgeAndContent()
        Dim B = Browser.Admin()
        Dim Send = Function(Group As String, T As String, C As String) Submit(B, "Admin_SendMessage.aspx", "SType", Group, "MessageTitle", T, "Message", C, "Submit4", "发送")
        Dim Post = Function(F As String()) Submit(B, "Admin_SendMessage.aspx", F)
        Dim Admin = Browser.Member("admin", "admin888")
        Dim T1 = U("甲"), T2 = U("乙"), Body = U("内容")
        Send("1", T1, "x")          ' group 1: the administrators
        Send("1", T2, Body)
        Assert.Contains(T1, Admin.GetPage("Message.aspx?Action=Inbox"))
        Assert.Contains("请输入要批量删除的用户名", Post({"UserName", "", "SendType", "1", "Submit1", "删除"}))
        Assert.Contains("请输入关键字", Post({"KeyWord", "", "SelType", "2", "Submit3", "删除"}))
        ' by age: the messages are new (a week) and unread ("all" without unread)
        Post({"DelDate", "7", "IsRead", "on", "Submit2", "删除"})
        Post({"DelDate", "all", "Submit2", "删除"})
        Assert.Contains(T2, Admin.GetPage("Message.aspx?Action=Inbox"))
        ' by keyword in the content
        Assert.Matches("操作删除[1-9]\d*条论坛短信成功", Post({"KeyWord", Body, "SelType", "2", "Submit3", "删除"}))
        Dim Inbox = Admin.GetPage("Message.aspx?Action=Inbox")
        Assert.DoesNotContain(T2, Inbox)
        Assert.Contains(T1, Inbox)
        ' by receiver, then by sender
        Assert.Matches("成功删除admin所有的短信共[1-9]\d*条", Post({"UserName", "admin", "SendType", "1", "Submit1", "删除"}))
        Assert.DoesNotContain(T1, Admin.GetPage("Message.aspx?Action=Inbox"))
        Send("1", T1, "x")
        Assert.Matches("成功删除系统管理员发送的短信共[1-9]\d*条", Post({"UserName", "系统管理员", "SendType", "0", "Submit1", "删除"}))
        Assert.DoesNotContain(T1, Admin.GetPage("Message.aspx?Action=Inbox"))
        Send("1", T1, "x")
        Assert.Matches("操作删除[1-9]\d*条", Post({"DelDate", "all", "IsRead", "on", "Submit2", "删除"}))
        Assert.DoesNotContain(T1, Admin.GetPage("Message.aspx?Action=Inbox"))
    End Sub

    ''' <summary>The folder that the forum's processes run in (run/ beside scripts/).</summary>
    Private Shared Function RunDir() As String
        Dim D = New IO.DirectoryInfo(AppContext.BaseDirectory)
        While D IsNot Nothing AndAlso Not IO.File.Exists(IO.Path.Combine(D.FullName, "scripts", "forum.sh"))
            D = D.Parent
        End While
        Return IO.Path.Combine(D.FullName, "run")
    End Function

    <Fact>
    Public Sub Database_CompressAndBackupToThePathShown()
        Dim B = Browser.Admin()
        Dim Html = B.GetPage("Admin_Database.aspx?Action=CompressData")
        Assert.Contains("数据库压缩成功", B.PostBack("Admin_Database.aspx?Action=CompressData", Html, "Submit1", "压缩数据库"))
        Html = B.GetPage("Admin_Database.aspx?Action=BackupData")
        Assert.Matches("^D:/DataBak/BBS/\d{12,14}\.bak$", Value(Html, "txtpath"))
        Dim Done = B.PostBack("Admin_Database.aspx?Action=BackupData", Html, "txtpath", Value(Html, "txtpath"), "Submit3", "备份数据库")
        Dim Saved = Regex.Match(Done, "备份数据库成功，您备份的数据库在服务器上的路径为(D:/DataBak/BBS/\d+\.bak)").Groups(1).Value
        Dim File = IO.Path.Combine(RunDir(), Saved)
        Assert.True(IO.File.Exists(File) AndAlso New IO.FileInfo(File).Length > 0, Done)
        IO.File.Delete(File)
    End Sub

    <Fact>
    Public Sub Database_ExistingBackupFileRefused()
        Dim B = Browser.Admin()
        Dim Html = B.GetPage("Admin_Database.aspx?Action=BackupData")
        ' the page backs up to D:/DataBak/BBS/<yyyyMdHms>.bak of the moment it runs: let those files exist
        Dim Made As New List(Of String)
        For S = -2 To 20
            Dim T = Date.Now.AddSeconds(S)
            Dim F = IO.Path.Combine(RunDir(), "D:/DataBak/BBS/" & T.Year & T.Month & T.Day & T.Hour & T.Minute & T.Second & ".bak")
            If Not IO.File.Exists(F) Then IO.File.WriteAllText(F, "") : Made.Add(F)
        Next
        Try
            Dim Done = B.PostBack("Admin_Database.aspx?Action=BackupData", Html, "txtpath", Value(Html, "txtpath"), "Submit3", "备份数据库")
            Assert.Contains("此备份文件已经存在", Done)
            Assert.DoesNotContain("备份数据库成功", Done)
        Finally
            Made.ForEach(Sub(F) IO.File.Delete(F))
        End Try
    End Sub

    ''' <summary>Template list rows: ID, name, default mark.</summary>
    Private Shared Function Templates(ByVal B As Browser) As List(Of String())
        Return Regex.Matches(B.GetPage("Admin_Template.aspx"), ">(\d+)</td>\s*<td[^>]*>&nbsp;<span[^>]*>([^<]*)</span></td>\s*<td[^>]*><span[^>]*>(.)</span>").
            Select(Function(m) New String() {m.Groups(1).Value, m.Groups(2).Value, m.Groups(3).Value}).ToList()
    End Function

    <Fact>
    Public Sub Templates_NewCloneRenameSetDefaultDelete()
        Dim B = Browser.Admin()
        Assert.Contains(Templates(B), Function(r) r(0) = "1" AndAlso r(2) = "√")
        Dim Name = U("模板")
        Assert.Contains("新模板创建成功", Submit(B, "Admin_Template.aspx", "New_TemplateName", Name, "New_DefID", "1", "Submit1", "新建"))
        Dim Id = Templates(B).Single(Function(r) r(1) = Name)(0)
        Assert.Contains("模板克隆成功", Submit(B, "Admin_Template.aspx", "OldID", "1", "NewID", Id, "Submit2", "克隆"))
        Assert.Contains("模板名修改成功", Submit(B, "Admin_Template.aspx", "Edit_ID", Id, "Edit_TemplateName", Name & "x", "Submit4", "修改"))
        Try
            Assert.Contains("成功设置模认模版", Submit(B, "Admin_Template.aspx", "Default_ID", Id, "Submit3", "设为默认"))
            Dim Rows = Templates(B)
            Assert.Equal("√", Rows.Single(Function(r) r(1) = Name & "x")(2))
            Assert.Equal("×", Rows.Single(Function(r) r(0) = "1")(2))
            Assert.Contains("此模版是正在使用中", B.GetPage("Admin_Template.aspx?Action=Del&ID=" & Id))
        Finally
            Submit(B, "Admin_Template.aspx", "Default_ID", "1", "Submit3", "设为默认")
        End Try
        Assert.Contains("成功删除模版", B.GetPage("Admin_Template.aspx?Action=Del&ID=" & Id))
        Assert.DoesNotContain(Templates(B), Function(r) r(0) = Id)
    End Sub

    <Fact>
    Public Sub Templates_SameCloneEmptyNameAndDefaultDeleteRefused()
        Dim B = Browser.Admin()
        Assert.Contains("目标模板和源模板不能相同", Submit(B, "Admin_Template.aspx", "OldID", "1", "NewID", "1", "Submit2", "克隆"))
        Assert.Contains("请输入模板名称", Submit(B, "Admin_Template.aspx", "New_TemplateName", "", "New_DefID", "1", "Submit1", "新建"))
        Assert.Contains("修改名称请输入新的模板名称", Submit(B, "Admin_Template.aspx", "Edit_ID", "1", "Edit_TemplateName", "", "Submit4", "修改"))
        Assert.Contains("此模版是正在使用中", B.GetPage("Admin_Template.aspx?Action=Del&ID=1"))
        Assert.Contains(Templates(B), Function(r) r(0) = "1" AndAlso r(2) = "√")
    End Sub
End Class
