Imports System.Web
Imports System.Data
Imports ObvoTor.Forum.Model

Namespace Components

''' <summary>
''' 前台页面共用的对象（核心部分）：论坛设置、当前用户（由 Cookie "BBS" 验证）、当前版块、
''' 页面的头部与底部、版块缓存、在线用户记录。各页的数据成员在 Publics_Front.vb、
''' Publics_Topics.vb、Publics_Member.vb 里。
''' 页面的用法：New Publics（读 BoardID、用户）→ 设 BoardID/Stats/Action → Nav() → Head() →
''' 页面内容 → Footer() → Dispose()。
''' </summary>
Partial Public Class Publics

#Region "论坛状态"
    ''' <summary>当前版块，取自 Request("BoardID")（不是数字时为 0），页面可以另设。</summary>
    Public BoardID As Integer
    ''' <summary>页面名称，如 "论坛首页"；在版块里而页面没有设时，Nav() 设为版块名称。</summary>
    Public Stats As String = ""
    ''' <summary>动作名称，如 "发表贴子"。</summary>
    Public Action As String = ""
    ''' <summary>模板，TemplateID 已设为论坛设置的 MainTemplateID。</summary>
    Public Template As New Template
    Public Cache As New VBCache
    Public Pages As New Page

    ''' <summary>
    ''' Filled by SystemConfig from the cached SysConfig row; it stays empty when that table has no
    ''' row.
    ''' </summary>
    Public BBSName As String = ""
    ''' <summary>
    ''' Captured once when the object is built, so every time written in one request shares this
    ''' value: the online record, the registration, the delayed login time and the cutoff for stale
    ''' online rows.
    ''' </summary>
    Public BBSNowTime As Date = Now()
    ''' <summary>
    ''' The constructor fills this from the first entry of X-Forwarded-For, or from REMOTE_ADDR when
    ''' that header is absent, and cuts it to 50 characters.
    ''' </summary>
    Public UserIP As String = ""
    Public BadWords As String = ""
    ''' <summary>
    ''' UserCount, NewUser, AllTopicCount, AllReplyCount and TodayReCount keep their defaults until
    ''' Nav calls LoadCounts.
    ''' </summary>
    Public UserCount As Integer
    Public NewUser As String = ""
    Public AllTopicCount As Integer
    Public AllReplyCount As Integer
    Public TodayReCount As Integer
    ''' <summary>
    ''' Recounted after every change this object makes to SysOnlineUser: UpdateOnline, DelOnlineData
    ''' and DelOnlineLoginUser.
    ''' </summary>
    Public OnlineCount As Integer
    Public MaxOnline As Integer

    ''' <summary>论坛 Cookie 的名称。</summary>
    Public ReadOnly CookiesName As String = "BBS"
    ''' <summary>
    ''' 要写出的论坛 Cookie（登录页填好值后 Response.Cookies.Add）。建立时是空的。
    ''' </summary>
    Public Cookies As HttpCookie
    ''' <summary>访客的在线标识（Cookie "OnlineID"），SysOnlineUser.CookiesID。</summary>
    Public CookiesID As String = ""

    Private BBSLogo As String = ""
    Private Copyright As String = ""
    ''' <summary>
    ''' Starts at 1, so the forum stays open when SystemConfig finds no SysConfig row; Nav treats 0
    ''' as closed.
    ''' </summary>
    Private IsOpen As Integer = 1
    ''' <summary>最高在线纪录的时间（SysConfig.MaxOnlineTime），页面底部与 MaxOnline 一起显示。</summary>
    Private MaxOnlineTime As String = ""

    ''' <summary>在线记录保留的分钟数：超过这么久没有访问的记录被删除。</summary>
    Private Const OnlineMinutes As Integer = 20
    ''' <summary>访客的用户组。</summary>
    Private Const GuestClassID As Integer = 5
    ''' <summary>
    ''' GuestName is both the stored and the shown name of a guest's online row.
    ''' </summary>
    Private Const GuestName As String = "游客"
    Private Const OnlineCookieName As String = "OnlineID"

    ''' <summary>核心部分自己的缓存对象（不改动页面的 Cache 对象的名称与有效时间）。</summary>
    Private CoreCache As New VBCache
#End Region

#Region "当前用户"
    ''' <summary>
    ''' FoundUser and the member fields below are set only by CheckUser and reset only by SetGuest,
    ''' which MakeCookiesEmpty also calls.
    ''' </summary>
    Public FoundUser As Boolean = False
    Public MemberID As Integer = 0
    Public MemberName As String = ""
    ''' <summary>密码的 MD5（32 位小写）。</summary>
    Public MemberPass As String = ""
    ''' <summary>用户组，访客为 5。</summary>
    Public ClassID As Integer = GuestClassID
    ''' <summary>管理员（用户组 1）。</summary>
    Public IsAdmin As Boolean = False
    ''' <summary>超级版主或版主（用户组 2、3）；是否管理当前版块见 FoundManage()。</summary>
    Public IsManage As Boolean = False
    ''' <summary>用户组的权限（UserClass.ClassSetting 按逗号分开，至少 21 项）。</summary>
    Public ClassSetting() As String

    ''' <summary>积分（UserData.Points）。</summary>
    Public MyPoints As Integer
    Public MyGradeName As String = ""
    ''' <summary>未读短信数。</summary>
    Public MyMessageCount As Integer
    ''' <summary>上次访问时间（本次请求之前记下的）。</summary>
    Public MyLastLoginTime As String = ""
    ''' <summary>
    ''' MyMoneys through MyCharm are copied from UserData by CheckUser and are zero or empty for
    ''' guests.
    ''' </summary>
    Public MyMoneys As Integer
    Public MyTopicNum As Integer
    Public MyPostNum As Integer
    Public MyDigestNum As Integer
    Public MyDeletedNum As Integer
    Public MyRegistTime As String = ""
    Public MyLoginTimes As Integer
    Public MyCharm As Integer

    ''' <summary>ChkLogin 成功登录的用户，Dispose() 时写入登录时间与 IP。</summary>
    Private LoginUserID As Integer
    ''' <summary>
    ''' LoginIP matters only while LoginUserID is above zero.
    ''' </summary>
    Private LoginIP As String
#End Region

#Region "当前版块"
    ''' <summary>
    ''' FoundBoard and the board fields are filled by LoadBoard during Nav, so before Nav they
    ''' describe no board.
    ''' </summary>
    Public FoundBoard As Boolean = False
    Public BoardName As String = ""
    ''' <summary>版主名单，逗号分开。</summary>
    Public Manager As String = ""
    ''' <summary>版块设置：0 锁定，1 保留，2 标题最大字节数，3 内容最大字节数。</summary>
    Public BoardSetting() As String

    ''' <summary>
    ''' BoardType 1 marks a certified board and BoardClassID the group limit; BoardSet checks both.
    ''' The guest default for BoardClassID means no group limit until a board row is read.
    ''' </summary>
    Private CurParentID As Integer
    Private BoardType As Integer
    Private BoardClassID As Integer = GuestClassID
    ''' <summary>
    ''' The names of certified users, matched with InList.
    ''' </summary>
    Private BoardUser As String = ""
#End Region

#Region "建立"
    ''' <summary>
    ''' The online ID is settled before CheckUser, and CheckUser always ends with a ClassSetting
    ''' array, either the member's or the guest's.
    ''' </summary>
    Public Sub New()
        Dim Req As HttpRequest = Request
        ' When a proxy header is present, only its first comma-separated entry is kept; otherwise
        ' REMOTE_ADDR is used.
        UserIP = Req.ServerVariables("HTTP_X_FORWARDED_FOR")
        If UserIP Is Nothing OrElse UserIP = "" Then
            UserIP = Req.ServerVariables("REMOTE_ADDR")
        Else
            UserIP = Trim(Split(UserIP, ",")(0))
        End If
        If UserIP Is Nothing Then UserIP = ""
        ' Kept to at most 50 characters before it is written to SysOnlineUser.
        If UserIP.Length > 50 Then UserIP = UserIP.Substring(0, 50)

        Dim Temp As String = Req("BoardID")
        ' Nine digits always fit in an Integer, so the length check keeps CInt from overflowing.
        ' Any value that Text.IsNumeric rejects, or that has ten or more characters, leaves
        ' BoardID at 0.
        If Text.IsNumeric(Temp) AndAlso Temp.Length < 10 Then BoardID = CInt(Temp)

        ' Starts empty and is sent only if a page adds it to Response.Cookies. ChkLogin and
        ' MakeCookiesEmpty may also place it in Request.Cookies.
        Cookies = New HttpCookie(CookiesName)
        GetCookiesID()
        SystemConfig()
        CheckUser()
    End Sub

    ''' <summary>
    ''' Always the current request, so the object can only be used inside an ASP.NET request.
    ''' </summary>
    Private ReadOnly Property Request() As HttpRequest
        Get
            Return HttpContext.Current.Request
        End Get
    End Property

    Private ReadOnly Property Response() As HttpResponse
        Get
            Return HttpContext.Current.Response
        End Get
    End Property

    ''' <summary>在线标识：Cookie "OnlineID"，没有时新建一个（浏览器关闭即失效）。</summary>
    Private Sub GetCookiesID()
        ' A missing, empty or over-64-character value is replaced by a new GUID in format N (32
        ' hex digits), which becomes this visitor's key in SysOnlineUser.
        Dim C As HttpCookie = Request.Cookies(OnlineCookieName)
        If Not C Is Nothing Then CookiesID = C.Value
        If CookiesID Is Nothing Then CookiesID = ""
        If CookiesID = "" Or CookiesID.Length > 64 Then
            CookiesID = Guid.NewGuid().ToString("N")
            Dim NewCookie As New HttpCookie(OnlineCookieName, CookiesID)
            NewCookie.HttpOnly = True
            ' No Expires is set, so this is a session cookie; Set replaces any OnlineID cookie
            ' already queued in this response.
            Response.Cookies.Set(NewCookie)
        End If
    End Sub
#End Region

#Region "论坛设置"
    ''' <summary>
    ''' 读论坛设置（缓存 "SysConfig"）：论坛名称、Logo、版权、是否开放、过滤字词、模板、最高在线。
    ''' 同时设 Template.TemplateID。
    ''' </summary>
    Public Sub SystemConfig()
        Dim Row As DataRow
        ' CoreCache is shared with ReloadBigBoard and ReloadSmallBoard, so its Name must be
        ' switched before each read or write.
        CoreCache.Name = "SysConfig"
        If CoreCache.IsEmpty Then
            Dim Rows As DataRow() = Db.GetDataRow("Select Top 1 BBSName, BBSLogo, Copyright, IsOpen, BadWords, MainTemplateID, MaxOnline, MaxOnlineTime From SysConfig Order By ID")
            ' Without a SysConfig row nothing is cached, so every call queries again, and the
            ' other settings keep their field defaults.
            If Rows.Length = 0 Then
                Template.TemplateID = 1
                Exit Sub
            End If
            Row = Rows(0)
            ' Reloadtime is set before the row is stored, so the entry is kept for 60; a change to
            ' SysConfig shows up once this entry is reloaded.
            CoreCache.Reloadtime = 60
            CoreCache.Value = Row
        Else
            Row = CType(CoreCache.Value, DataRow)
        End If
        BBSName = StrOf(Row("BBSName"))
        BBSLogo = StrOf(Row("BBSLogo"))
        Copyright = StrOf(Row("Copyright"))
        IsOpen = IntOf(Row("IsOpen"))
        BadWords = StrOf(Row("BadWords"))
        MaxOnline = IntOf(Row("MaxOnline"))
        MaxOnlineTime = FormatDate(Row("MaxOnlineTime"))
        Template.TemplateID = IntOf(Row("MainTemplateID"))
        ' A zero or non-numeric MainTemplateID falls back to template 1, as a missing row does.
        If Template.TemplateID = 0 Then Template.TemplateID = 1
    End Sub

    ''' <summary>会员数、最新会员、主题数、贴子数、今日贴子数，每次从表里数。</summary>
    Private Sub LoadCounts()
        ' @Today is midnight of the server's current day, so TodayReCount counts the replies
        ' posted since then.
        Db("@Today", SqlDbType.DateTime) = Now.Date
        ' One round trip returns the four counts as columns 0 to 3 of a single row.
        Dim Rows As DataRow() = Db.GetDataRow("Select (Select Count(*) From UserData), (Select Count(*) From BBSTopic), (Select Count(*) From BBSReply), (Select Count(*) From BBSReply Where PostTime>=@Today)")
        If Rows.Length > 0 Then
            UserCount = IntOf(Rows(0)(0))
            AllTopicCount = IntOf(Rows(0)(1))
            AllReplyCount = IntOf(Rows(0)(2))
            TodayReCount = IntOf(Rows(0)(3))
        End If
        ' The row with the highest UserID counts as the newest member; the result is an empty
        ' string when UserData is empty.
        NewUser = StrOf(Db.ExecuteScalar("Select Top 1 UserName From UserData Order By UserID Desc"))
    End Sub
#End Region

#Region "用户"
    ''' <summary>
    ''' 由 Cookie "BBS"（UserID、UserName、Password）在 UserData 里找用户。用户名与密码 MD5 都对上
    ''' （有 UserID 时也要对上），且未被锁定（UserStatus 1），才算登录。
    ''' </summary>
    Private Sub CheckUser()
        ' Starting as a guest means every early Exit Sub below leaves a consistent guest state
        ' with the guest permissions.
        SetGuest()
        Dim C As HttpCookie = Request.Cookies(CookiesName)
        If C Is Nothing Then Exit Sub
        Dim CUserID As String = C("UserID")
        Dim CUserName As String = C("UserName")
        Dim CPassword As String = C("Password")
        If CUserName Is Nothing OrElse CUserName = "" Then Exit Sub
        If CPassword Is Nothing OrElse CPassword = "" Then Exit Sub
        Dim SQL As String = "Select u.UserID, u.UserName, u.Password, u.ClassID, u.UserStatus, u.Points, u.Moneys, u.Charm, " & _
            "u.TopicNum, u.PostNum, u.DigestNum, u.DeletedNum, u.RegistTime, u.LastLoginTime, u.LoginTimes, " & _
            "ISNULL(g.GradeName, '') As GradeName " & _
            "From UserData u Left Join UserGrade g On g.GradeID = u.GradeID " & _
            "Where u.UserName=@UserName And u.Password=@Password"
        Db("@UserName", SqlDbType.NVarChar) = CUserName
        Db("@Password", SqlDbType.NVarChar) = CPassword
        ' The UserID narrows the match only when the cookie holds a short numeric value; otherwise
        ' the name and password alone decide.
        If Text.IsNumeric(CUserID) AndAlso CUserID.Length < 10 Then
            SQL &= " And u.UserID=@UserID"
            Db("@UserID", SqlDbType.Int) = CInt(CUserID)
        End If
        Dim Rows As DataRow() = Db.GetDataRow(SQL)
        If Rows.Length = 0 Then Exit Sub
        Dim Row As DataRow = Rows(0)
        ' UserStatus 1 counts as locked, so such an account stays a guest even when its cookie
        ' matches.
        If IntOf(Row("UserStatus")) = 1 Then Exit Sub

        FoundUser = True
        MemberID = IntOf(Row("UserID"))
        MemberName = StrOf(Row("UserName"))
        MemberPass = StrOf(Row("Password"))
        ClassID = IntOf(Row("ClassID"))
        ' Only group 1 sets IsAdmin and only groups 2 and 3 set IsManage; any other value, custom
        ' groups above 5 included, sets neither flag.
        IsAdmin = (ClassID = 1)
        IsManage = (ClassID = 2 Or ClassID = 3)
        MyPoints = IntOf(Row("Points"))
        MyMoneys = IntOf(Row("Moneys"))
        MyCharm = IntOf(Row("Charm"))
        MyTopicNum = IntOf(Row("TopicNum"))
        MyPostNum = IntOf(Row("PostNum"))
        MyDigestNum = IntOf(Row("DigestNum"))
        MyDeletedNum = IntOf(Row("DeletedNum"))
        MyLoginTimes = IntOf(Row("LoginTimes"))
        MyGradeName = StrOf(Row("GradeName"))
        MyRegistTime = FormatDate(Row("RegistTime"))
        MyLastLoginTime = FormatDate(Row("LastLoginTime"))
        ' A member with no recorded last visit gets the time of this request instead.
        If MyLastLoginTime = "" Then MyLastLoginTime = FormatDate(BBSNowTime)
        ClassSetting = LoadClassSetting(ClassID)

        Db("@UserName", SqlDbType.NVarChar) = MemberName
        ' Counts the messages addressed to this member's name that are unread and not deleted.
        MyMessageCount = IntOf(Db.ExecuteScalar("Select Count(*) From UserMessage Where SendTo=@UserName And ReadYN=0 And isDeleted=0"))
    End Sub

    ''' <summary>当前用户回到访客。</summary>
    Private Sub SetGuest()
        FoundUser = False
        MemberID = 0
        MemberName = ""
        MemberPass = ""
        ClassID = GuestClassID
        IsAdmin = False
        IsManage = False
        MyPoints = 0 : MyMoneys = 0 : MyCharm = 0 : MyTopicNum = 0 : MyPostNum = 0
        MyDigestNum = 0 : MyDeletedNum = 0 : MyLoginTimes = 0 : MyMessageCount = 0
        MyGradeName = "" : MyRegistTime = "" : MyLastLoginTime = ""
        ClassSetting = LoadClassSetting(GuestClassID)
    End Sub

    ''' <summary>用户组的权限数组，没有这个用户组时用注册会员（访客用访客组）的；不足 21 项的补 "0"。</summary>
    Private Function LoadClassSetting(ByVal UserClassID As Integer) As String()
        Db("@ClassID", SqlDbType.Int) = UserClassID
        Dim Setting As Object = Db.ExecuteScalar("Select ClassSetting From UserClass Where ClassID=@ClassID")
        ' A missing group falls back to group 4, while guests fall back to group 5 itself. Because
        ' UserClassID <> Fallback stops the recursion after one step, a missing fallback row
        ' yields all "0". For example, ClassID 7 with no row tries group 4, and if that is also
        ' absent gets 21 zeros.
        If Setting Is Nothing OrElse IsDBNull(Setting) Then
            Dim Fallback As Integer = 4
            If UserClassID = GuestClassID Then Fallback = GuestClassID
            If UserClassID <> Fallback Then Return LoadClassSetting(Fallback)
            Setting = ""
        End If
        Dim Parts() As String = Split(CStr(Setting), ",")
        ' Padding to at least 21 entries lets callers index 0 to 20 without bounds checks. For
        ' example, "1,1,,0" gives "1","1","0","0" followed by 17 more "0" entries; longer settings
        ' keep every entry.
        Dim Count As Integer = Math.Max(Parts.Length, 21)
        Dim Result(Count - 1) As String
        Dim i As Integer
        For i = 0 To Count - 1
            If i < Parts.Length AndAlso Trim(Parts(i)) <> "" Then
                Result(i) = Trim(Parts(i))
            Else
                Result(i) = "0"
            End If
        Next
        Return Result
    End Function

    ''' <summary>当前用户管理当前版块：管理员、超级版主，或名字在版主名单里。</summary>
    Public Function FoundManage() As Boolean
        ' Group 2 manages every board, but group 3 must also be listed in Manager, so IsManage
        ' alone does not grant this.
        If Not FoundUser Then Return False
        If IsAdmin Or ClassID = 2 Then Return True
        Return InList(Manager, MemberName)
    End Function

    ''' <summary>
    ''' 登录验证：一行，0 = 1 用户名与密码对（且未被锁定），1 UserID，2 用户名；不对时 0 = 0。
    ''' 对时登录次数加 1；登录时间与 IP（UserData.LastLoginTime、LastLoginIP）到 Dispose() 时才写，
    ''' 登录页在这之前读到的是上一次登录的。
    ''' </summary>
    Public Function ChkLogin(ByVal UserName As String, ByVal Password As String, ByVal IP As String) As DataRow()
        Db("@UserName", SqlDbType.NVarChar) = UserName
        Db("@Password", SqlDbType.NVarChar) = Password
        Dim Rows As DataRow() = Db.GetDataRow("Select UserID, UserName, UserStatus From UserData Where UserName=@UserName And Password=@Password")
        ' A wrong name or password and a locked account both return the same row (0, 0, "").
        If Rows.Length = 0 OrElse IntOf(Rows(0)("UserStatus")) = 1 Then
            Return OneRow(0, 0, "")
        End If
        Dim ID As Integer = IntOf(Rows(0)("UserID"))
        Db("@UserID", SqlDbType.Int) = ID
        Db.ExecuteUpdate("Update UserData Set LoginTimes=LoginTimes+1 Where UserID=@UserID")
        ' Storing the ID is what makes Dispose write LastLoginTime and LastLoginIP. GoToErr and
        ' the closed-forum path in Nav also reach Dispose.
        LoginUserID = ID
        LoginIP = IP
        ' ASP.NET on Windows shows a cookie added to Response.Cookies in Request.Cookies as well, and the login
        ' page reads Request.Cookies("BBS")("UlastLoginDate") right after adding Cookies; Mono does not.
        Request.Cookies.Set(Cookies)
        Return OneRow(1, ID, StrOf(Rows(0)("UserName")))
    End Function

    ''' <summary>清除论坛 Cookie（写出一个过期的 "BBS"），当前用户回到访客，Cookies 换成新的空 Cookie。</summary>
    Public Sub MakeCookiesEmpty()
        ' An expiry a year in the past makes the browser drop the cookie; Set replaces any BBS
        ' cookie already queued in this response.
        Dim Old As New HttpCookie(CookiesName)
        Old.Value = ""
        Old.Expires = Now.AddYears(-1)
        Response.Cookies.Set(Old)
        Cookies = New HttpCookie(CookiesName)
        ' Only a login earlier in this request puts BBS into Request.Cookies, so only then is that
        ' copy replaced by the new empty cookie.
        If LoginUserID > 0 Then Request.Cookies.Set(Cookies)
        SetGuest()
    End Sub

    ''' <summary>删除一个访客的在线记录。</summary>
    Public Sub DelOnlineData(ByVal OnlineID As String)
        Db("@CookiesID", SqlDbType.NVarChar) = OnlineID
        Db.ExecuteUpdate("Delete From SysOnlineUser Where CookiesID=@CookiesID")
        ' OnlineCount is refreshed so that anything shown later in the page reflects the deletion.
        OnlineCount = CountOnline(0)
    End Sub

    ''' <summary>删除一个会员（按用户名）的全部在线记录。</summary>
    Public Sub DelOnlineLoginUser(ByVal UserName As String)
        Db("@UserName", SqlDbType.NVarChar) = UserName
        ' UserID>0 limits the delete to member rows; guest rows carry UserID 0.
        Db.ExecuteUpdate("Delete From SysOnlineUser Where UserName=@UserName And UserID>0")
        OnlineCount = CountOnline(0)
    End Sub

    ''' <summary>
    ''' 注册：UserName, Password(MD5), Sex, Email, Question, Answer(MD5), IP, HomePage, OICQ, MSN, ICQ, From,
    ''' Sign, Birthday, Face, Width, Height, UserType。一行：0 = -1 用户名已被使用，否则 0 = 1、1 新 UserID。
    ''' 新会员为用户组 4，等级取该组最低的等级；论坛设置的会员数与最新会员随之更新。
    ''' </summary>
    Public Function SaveRegister(ByVal UserName As String, ByVal Password As String, ByVal Sex As String, _
        ByVal Email As String, ByVal Question As String, ByVal Answer As String, ByVal IP As String, _
        ByVal HomePage As String, ByVal OICQ As String, ByVal MSN As String, ByVal ICQ As String, _
        ByVal From As String, ByVal Sign As String, ByVal Birthday As String, ByVal Face As String, _
        ByVal Width As Integer, ByVal Height As Integer, ByVal UserType As Integer) As DataRow()

        Db("@UserName", SqlDbType.NVarChar) = UserName
        ' Any existing row with this name returns (-1, 0) before anything is written.
        If IntOf(Db.ExecuteScalar("Select Count(*) From UserData Where UserName=@UserName")) > 0 Then
            Return OneRow(-1, 0)
        End If

        Db("@ClassID", SqlDbType.Int) = 4
        ' The group-4 grade with the lowest MinPosts becomes the starting grade, with ties broken
        ' by GradeID; grade 1 is used when group 4 has no grades.
        Dim GradeID As Integer = IntOf(Db.ExecuteScalar("Select Top 1 GradeID From UserGrade Where ClassID=@ClassID Order By MinPosts, GradeID"))
        If GradeID = 0 Then GradeID = 1

        Db("@UserName", SqlDbType.NVarChar) = UserName
        Db("@Password", SqlDbType.NVarChar) = Password
        ' The free-text profile fields pass through TopicUnQuote. Password, Answer and IP are
        ' stored as given, with Answer and IP turned into "" when Nothing.
        Db("@Question", SqlDbType.NVarChar) = TopicUnQuote(Question)
        Db("@Answer", SqlDbType.NVarChar) = NotNull(Answer)
        Db("@GradeID", SqlDbType.Int) = GradeID
        Db("@Sex", SqlDbType.NVarChar) = TopicUnQuote(Sex)
        Db("@Email", SqlDbType.NVarChar) = TopicUnQuote(Email)
        Db("@HomePage", SqlDbType.NVarChar) = TopicUnQuote(HomePage)
        Db("@OICQ", SqlDbType.NVarChar) = TopicUnQuote(OICQ)
        Db("@ICQ", SqlDbType.NVarChar) = TopicUnQuote(ICQ)
        Db("@MSN", SqlDbType.NVarChar) = TopicUnQuote(MSN)
        Db("@City", SqlDbType.NVarChar) = TopicUnQuote(From)
        Db("@HeadFile", SqlDbType.NVarChar) = TopicUnQuote(Face)
        Db("@HeadWidth", SqlDbType.Int) = Width
        Db("@HeadHeight", SqlDbType.Int) = Height
        Db("@Sign", SqlDbType.NText) = TopicUnQuote(Sign)
        Db("@Birthday", SqlDbType.NVarChar) = TopicUnQuote(Birthday)
        Db("@Now", SqlDbType.DateTime) = BBSNowTime
        Db("@IP", SqlDbType.NVarChar) = NotNull(IP)
        Db("@UserType", SqlDbType.Int) = UserType
        ' The new member starts in group 4 with LoginTimes 1, MessageCount 0 and UserStatus 0, and
        ' registration and last login share the same time and IP.
        Db.ExecuteUpdate("Insert Into UserData (UserName, Password, Question, Answer, ClassID, GradeID, Sex, Email, HomePage, " & _
            "OICQ, ICQ, MSN, City, HeadFile, HeadWidth, HeadHeight, Sign, Birthday, RegistTime, RegistIP, LastLoginTime, " & _
            "LastLoginIP, LoginTimes, MessageCount, UserStatus, user_type) Values (@UserName, @Password, @Question, @Answer, 4, " & _
            "@GradeID, @Sex, @Email, @HomePage, @OICQ, @ICQ, @MSN, @City, @HeadFile, @HeadWidth, @HeadHeight, @Sign, @Birthday, " & _
            "@Now, @IP, @Now, @IP, 1, 0, 0, @UserType)")

        Db("@UserName", SqlDbType.NVarChar) = UserName
        ' The new ID is read back by name, taking the highest UserID among matching rows.
        Dim NewID As Integer = IntOf(Db.ExecuteScalar("Select Top 1 UserID From UserData Where UserName=@UserName Order By UserID Desc"))

        Return OneRow(1, NewID)
    End Function
#End Region

#Region "版块"
    ''' <summary>读当前版块（Nav 里调用）：名称、版主、设置、类型、用户组、认证用户。</summary>
    Private Sub LoadBoard()
        ' The board fields are cleared first, so a zero BoardID or an unknown board leaves
        ' FoundBoard False and BoardSetting Nothing.
        FoundBoard = False
        BoardName = ""
        Manager = ""
        BoardSetting = Nothing
        If BoardID <= 0 Then Exit Sub
        Db("@BoardID", SqlDbType.Int) = BoardID
        Dim Rows As DataRow() = Db.GetDataRow("Select BoardID, BoardName, ParentID, BoardType, ClassID, Manager, BoardUser, BoardSetting From Board Where BoardID=@BoardID")
        If Rows.Length = 0 Then Exit Sub
        Dim Row As DataRow = Rows(0)
        FoundBoard = True
        BoardName = StrOf(Row("BoardName"))
        CurParentID = IntOf(Row("ParentID"))
        BoardType = IntOf(Row("BoardType"))
        BoardClassID = IntOf(Row("ClassID"))
        Manager = StrOf(Row("Manager"))
        BoardUser = StrOf(Row("BoardUser"))
        Dim Parts() As String = Split(StrOf(Row("BoardSetting")), ",")
        ' Entries that Text.IsNumeric rejects take the default at their position, and extra
        ' non-numeric entries become "0". For example, "1,x" becomes "1","0","100","50000".
        Dim Defaults() As String = {"0", "0", "100", "50000"}
        Dim Count As Integer = Math.Max(Parts.Length, Defaults.Length)
        Dim Setting(Count - 1) As String
        Dim i As Integer
        For i = 0 To Count - 1
            If i < Parts.Length AndAlso Text.IsNumeric(Trim(Parts(i))) Then
                Setting(i) = Trim(Parts(i))
            ElseIf i < Defaults.Length Then
                Setting(i) = Defaults(i)
            Else
                Setting(i) = "0"
            End If
        Next
        BoardSetting = Setting
    End Sub

    ''' <summary>
    ''' 进入版块的检查（在 Nav 之后）：版块不存在 → 错误 10；版块的用户组高于当前用户 → 49；
    ''' 认证版块只让管理员、本版版主与认证用户进入 → 60。
    ''' 版块用户组 1-5 依次为管理员、超级版主、版主、注册会员、访客：用户组编号不大于版块的才能进入
    ''' （自定义用户组按注册会员算）；版块设为自定义用户组时，只有该组与管理人员能进入。
    ''' </summary>
    Public Sub BoardSet()
        ' A page without a board needs no access check.
        If BoardID <= 0 Then Exit Sub
        ' GoToErr ends the request through Response.Redirect, so none of the later checks run
        ' after it.
        If Not FoundBoard Then GoToErr(10)
        ' Administrators and managers of this board skip both the group check and the
        ' certification check.
        If IsAdmin Or FoundManage() Then Exit Sub
        ' BoardClassID 0 or 5 places no group limit, so guests may enter as well.
        If BoardClassID > 0 And BoardClassID <> GuestClassID Then
            Dim Allowed As Boolean
            ' A custom group above 5 is exclusive. For example, BoardClassID 7 admits only class 7
            ' and classes 1 to 3.
            If BoardClassID > GuestClassID Then
                Allowed = (ClassID = BoardClassID) Or (ClassID >= 1 And ClassID <= 3)
            Else
                ' Standard groups are ranked. For example, BoardClassID 4 admits classes 1 to 4
                ' and custom groups, which are counted as 4, but not guests (5).
                Dim Rank As Integer = ClassID
                If Rank > GuestClassID Then Rank = 4
                Allowed = (Rank <= BoardClassID)
            End If
            If Not Allowed Then GoToErr(49)
        End If
        ' A certified board also requires a logged-in member whose name appears in BoardUser.
        If BoardType = 1 Then
            If Not FoundUser Then GoToErr(60)
            If Not InList(BoardUser, MemberName) Then GoToErr(60)
        End If
    End Sub
#End Region

#Region "导航与页面部件"
    ''' <summary>
    ''' 每个前台页面先调用：论坛关闭时（管理员与登录页除外）显示关闭信息并结束；
    ''' 重新读分区（缓存 "BigBoard"）；读当前版块；数会员、贴子；记下本次访问的在线记录并数在线人数。
    ''' </summary>
    Public Sub Nav()
        ' Reading the settings again refreshes IsOpen and resets Template.TemplateID to the main
        ' template before anything is rendered.
        SystemConfig()
        If IsOpen = 0 And Not IsAdmin Then
            Dim Path As String = LCase(Request.Path)
            ' Because the login page is exempt, an administrator who is not yet signed in can
            ' still log in while the forum is closed.
            If Not Path.EndsWith("/login.aspx") Then
                Dim Msg As String
                Template.PageName = "Main"
                Msg = Template.ReadTemplate("提示信息")
                Msg = Replace(Msg, "{论坛名称}", BBSName)
                Msg = Replace(Msg, "{页面名称}", "论坛关闭")
                Msg = Replace(Msg, "{提示内容}", "论坛暂时关闭，请稍后再来访问。")
                ' Top and Footer only need fields and templates, so they are built first. Dispose
                ' then writes any pending login and closes the database before Response.End stops
                ' the request.
                Msg = Top() & Msg & Footer()
                Dispose()
                Response.Write(Msg)
                Response.End()
            End If
        End If
        ReloadBigBoard()
        LoadBoard()
        ' A Stats value set by the page wins; only an empty one takes the board name, which then
        ' also appears in the title and in the online record.
        If (Stats Is Nothing OrElse Stats = "") And FoundBoard Then Stats = BoardName
        LoadCounts()
        ' UpdateOnline runs last so the online row records the final Stats and BoardID.
        UpdateOnline()
    End Sub

    ''' <summary>页面的 HTML 开头（到 body），页面标题为 页面名称 - 动作 - 论坛名称。</summary>
    Public Function Top() As String
        ' Empty parts are skipped together with their separators. For example, Stats "A" with an
        ' empty Action gives "A - " followed by BBSName, and with both empty the title is BBSName
        ' alone.
        Dim Title As String = ""
        If Not Stats Is Nothing AndAlso Stats <> "" Then Title = Stats
        If Not Action Is Nothing AndAlso Action <> "" Then
            If Title <> "" Then Title &= " - "
            Title &= Action
        End If
        If Title <> "" Then Title &= " - "
        Title &= BBSName
        Template.PageName = "Main"
        Dim Temp As String = Template.ReadTemplate("页面顶部")
        ' Only the title is HTML-encoded; BBSName goes into the template as stored.
        Temp = Replace(Temp, "{页面标题}", Text.HTMLEnCode(Title))
        Temp = Replace(Temp, "{论坛名称}", BBSName)
        Return Temp
    End Function

    ''' <summary>页面开头与论坛菜单（访客与会员不同，管理员另有管理中心链接）。</summary>
    Public Function Head() As String
        ' Top leaves Template.PageName at "Main", and the menu templates read below come from that
        ' page.
        Dim Temp As String = Top()
        Dim Menu As String
        If FoundUser Then
            Menu = Template.ReadTemplate("会员菜单")
            Dim AdminLink As String = ""
            If IsAdmin Then AdminLink = Template.ReadTemplate("管理链接")
            Menu = Replace(Menu, "{管理链接}", AdminLink)
            Menu = Replace(Menu, "{用户名}", MemberName)
            Menu = Replace(Menu, "{短信数}", CStr(MyMessageCount))
            Menu = Replace(Menu, "{用户等级}", MyGradeName)
        Else
            Menu = Template.ReadTemplate("游客菜单")
        End If
        Menu = Replace(Menu, "{论坛名称}", BBSName)
        Menu = Replace(Menu, "{论坛Logo}", BBSLogo)
        ' The current time shown is the request time fixed when the object was built.
        Menu = Replace(Menu, "{现在时间}", FormatDate(BBSNowTime))
        Return Temp & Menu
    End Function

    ''' <summary>页面底部：版权与 HTML 结尾。</summary>
    Public Function Footer() As String
        ' PageName is set again so the footer always comes from the Main templates, whatever the
        ' page set after Head.
        Template.PageName = "Main"
        Dim Temp As String = Template.ReadTemplate("页面底部")
        Temp = Replace(Temp, "{版权信息}", Copyright)
        Temp = Replace(Temp, "{最高在线}", CStr(MaxOnline))
        Temp = Replace(Temp, "{最高在线时间}", MaxOnlineTime)
        Temp = Replace(Temp, "{论坛名称}", BBSName)
        Return Temp
    End Function

    ''' <summary>转到错误提示页 _Error.aspx?ErrNum=n，请求就此结束。</summary>
    Public Sub GoToErr(ByVal ErrNum As Integer)
        ' Dispose runs first because Redirect with True ends the request, and no code after it on
        ' the page would run.
        Dispose()
        Response.Redirect("_Error.aspx?ErrNum=" & ErrNum, True)
    End Sub

    ''' <summary>表单来自本站：Referer 的主机名与本站的主机名相同。</summary>
    Public Function ChkPost() As Boolean
        ' A missing Referer counts as coming from another site, so a post without one is refused.
        Dim Referer As String = Request.ServerVariables("HTTP_REFERER")
        If Referer Is Nothing OrElse Referer = "" Then Return False
        Dim RefererHost As String
        Try
            ' A Referer that Uri cannot parse is refused.
            RefererHost = New Uri(Referer).Host
        Catch
            Return False
        End Try
        Dim HostHeader As String = Request.ServerVariables("HTTP_HOST")
        If Not HostHeader Is Nothing AndAlso HostHeader <> "" Then
            Try
                ' The Host header may carry a port, so it is parsed to compare host names only. A
                ' malformed header falls through to the next check.
                If String.Compare(New Uri("http://" & HostHeader).Host, RefererHost, True) = 0 Then Return True
            Catch
            End Try
        End If
        ' SERVER_NAME and then Request.Url are tried in turn; any case-insensitive match accepts
        ' the post.
        Dim ServerName As String = Request.ServerVariables("SERVER_NAME")
        If Not ServerName Is Nothing AndAlso ServerName <> "" Then
            If String.Compare(ServerName, RefererHost, True) = 0 Then Return True
        End If
        Return String.Compare(Request.Url.Host, RefererHost, True) = 0
    End Function

    ''' <summary>写入刚登录用户的登录时间与 IP（见 ChkLogin），关闭本对象的数据库对象（之后仍可再用）。</summary>
    Public Sub Dispose()
        ' LoginUserID is cleared before the update, so a second Dispose, for example from GoToErr,
        ' does not write again.
        If LoginUserID > 0 Then
            Db("@Now", SqlDbType.DateTime) = BBSNowTime
            Db("@IP", SqlDbType.NVarChar) = NotNull(LoginIP)
            Db("@UserID", SqlDbType.Int) = LoginUserID
            LoginUserID = 0
            Db.ExecuteUpdate("Update UserData Set LastLoginTime=@Now, LastLoginIP=@IP Where UserID=@UserID")
        End If
        ' The Db property creates a new SqlDatabase on its next use, which is why methods still
        ' work after Dispose.
        If Not _Db Is Nothing Then
            _Db.Dispose()
            _Db = Nothing
        End If
    End Sub
#End Region

#Region "版块缓存"
    ''' <summary>分区（ParentID 0 的版块）写入缓存 "BigBoard"：0 BoardID，1 BoardName，按 OrderID、BoardID 排序。</summary>
    Public Sub ReloadBigBoard()
        ' This always queries and overwrites the cached list; Nav calls it on every page.
        Dim Rows As DataRow() = Db.GetDataRow("Select BoardID, BoardName From Board Where ParentID=0 Order By OrderID, BoardID")
        ' The Name must be switched before the write because SystemConfig uses the same cache
        ' object.
        CoreCache.Name = "BigBoard"
        CoreCache.Reloadtime = 600
        CoreCache.Value = Rows
    End Sub

    ''' <summary>
    ''' 一个分区的版块写入缓存 "SmallBoard_分区ID"：0 ParentID，1 BoardID，2 BoardName，3 认证版块（BoardType 1），
    ''' 4 BoardImg，5 Introduce，6 版主，7 主题数，8 贴子数，9 最后发表 "标题|||用户|||时间|||主题ID"（没有贴子为 ""），
    ''' 10 BoardSetting。主题数、贴子数与最后发表从贴子表里取。
    ''' </summary>
    Public Sub ReloadSmallBoard(ByVal ParentID As Integer)
        ' The columns are added in the order that pages index them, 0 to 10.
        Dim Table As New DataTable("SmallBoard")
        Table.Columns.Add("ParentID", GetType(Integer))
        Table.Columns.Add("BoardID", GetType(Integer))
        Table.Columns.Add("BoardName", GetType(String))
        Table.Columns.Add("BoardType", GetType(Integer))
        Table.Columns.Add("BoardImg", GetType(String))
        Table.Columns.Add("Introduce", GetType(String))
        Table.Columns.Add("Manager", GetType(String))
        Table.Columns.Add("TopicNum", GetType(Integer))
        Table.Columns.Add("PostNum", GetType(Integer))
        Table.Columns.Add("LastPost", GetType(String))
        Table.Columns.Add("BoardSetting", GetType(String))

        Db("@ParentID", SqlDbType.Int) = ParentID
        ' Columns 7 and 8 of each row are the topic and reply counts from the two subqueries.
        Dim Boards As DataRow() = Db.GetDataRow("Select b.BoardID, b.BoardName, b.BoardType, b.BoardImg, b.Introduce, b.Manager, b.BoardSetting, " & _
            "(Select Count(*) From BBSTopic t Where t.BoardID=b.BoardID), (Select Count(*) From BBSReply r Where r.BoardID=b.BoardID) " & _
            "From Board b Where b.ParentID=@ParentID Order By b.OrderID, b.BoardID")
        Dim i As Integer
        For i = 0 To Boards.Length - 1
            Dim B As DataRow = Boards(i)
            Dim LastPost As String = ""
            Db("@BoardID", SqlDbType.Int) = IntOf(B(0))
            ' The topic with the latest LastReplyTime, newest ID first on ties, supplies the last
            ' post. A topic without replies falls back to its poster and PostTime.
            Dim Last As DataRow() = Db.GetDataRow("Select Top 1 ID, Title, UserName, LastReplyUser, LastReplyTime, PostTime From BBSTopic Where BoardID=@BoardID Order By LastReplyTime Desc, ID Desc")
            If Last.Length > 0 Then
                Dim LastUser As String = StrOf(Last(0)("LastReplyUser"))
                If LastUser = "" Then LastUser = StrOf(Last(0)("UserName"))
                Dim LastTime As Object = Last(0)("LastReplyTime")
                If IsDBNull(LastTime) Then LastTime = Last(0)("PostTime")
                ' "|||" inside a title is shortened to "||". For example, title "A|||B" becomes
                ' "A||B|||user|||time|||12", which splits on "|||" into title, user, time and
                ' topic ID.
                LastPost = Replace(StrOf(Last(0)("Title")), "|||", "||") & "|||" & LastUser & "|||" & FormatDate(LastTime) & "|||" & IntOf(Last(0)("ID"))
            End If
            Dim Setting As String = StrOf(B(6))
            ' An empty BoardSetting is stored as the same defaults that LoadBoard applies.
            If Setting = "" Then Setting = "0,0,100,50000"
            Table.Rows.Add(ParentID, IntOf(B(0)), StrOf(B(1)), IntOf(B(2)), StrOf(B(3)), StrOf(B(4)), StrOf(B(5)), _
                IntOf(B(7)), IntOf(B(8)), LastPost, Setting)
        Next
        ' A partition with no boards gives a zero-length array.
        Dim Rows(Table.Rows.Count - 1) As DataRow
        Table.Rows.CopyTo(Rows, 0)
        CoreCache.Name = "SmallBoard_" & ParentID
        CoreCache.Reloadtime = 120
        CoreCache.Value = Rows
    End Sub
#End Region

#Region "在线用户"
    ''' <summary>
    ''' 删除 20 分钟没有访问的在线记录；按在线标识（CookiesID）更新本访客的记录，没有就新加一条：
    ''' 用户名（访客为 "游客"）、用户组、页面名称、动作、版块、地址、IP、时间。然后数在线人数。
    ''' </summary>
    Private Sub UpdateOnline()
        ' RawUrl includes the query string and is cut to 500 characters.
        Dim URL As String = Request.RawUrl
        If URL Is Nothing Then URL = ""
        If URL.Length > 500 Then URL = URL.Substring(0, 500)
        Dim Name As String = GuestName
        Dim ShowName As String = GuestName
        If FoundUser Then
            Name = MemberName
            ShowName = MemberName
            Dim Hidden As HttpCookie = Request.Cookies("IsHidden")
            ' With the IsHidden cookie set to "1", a member keeps the real UserName in the row,
            ' but ShowName holds the hidden label.
            If Not Hidden Is Nothing AndAlso Hidden.Value = "1" Then ShowName = "隐身会员"
        End If

        ' Stale rows are removed first, so the count below covers only visitors seen in the last
        ' 20 minutes.
        Db("@Old", SqlDbType.DateTime) = BBSNowTime.AddMinutes(-OnlineMinutes)
        Db.ExecuteUpdate("Delete From SysOnlineUser Where LastTime<@Old")

        ' Names and values are kept as pairs in one array so the same parameters can be set again
        ' before the insert.
        Dim Values As Object() = {"@UserName", Name, "@ShowName", ShowName, "@Action", CutLeft(NotNull(Action), 255), _
            "@Stats", CutLeft(NotNull(Stats), 255), "@ActionURL", URL, "@UserIP", UserIP, "@CookiesID", CookiesID}
        Dim Updated As Integer
        SetOnlineParams(Values)
        Updated = Db.ExecuteUpdate("Update SysOnlineUser Set UserName=@UserName, ShowName=@ShowName, Action=@Action, BoardID=@BoardID, " & _
            "Stats=@Stats, ActionURL=@ActionURL, UserGroupID=@ClassID, ClassID=@ClassID, UserID=@UserID, UserIP=@UserIP, LastTime=@Now " & _
            "Where CookiesID=@CookiesID")
        ' Zero updated rows means this CookiesID has no row, either because the visitor is new or
        ' because the row expired. A row is then inserted with StartTime equal to LastTime.
        If Updated = 0 Then
            SetOnlineParams(Values)
            Db.ExecuteUpdate("Insert Into SysOnlineUser (UserName, Action, ShowName, BoardID, Stats, ActionURL, UserGroupID, UserIP, ClassID, " & _
                "UserID, CookiesID, StartTime, LastTime) Values (@UserName, @Action, @ShowName, @BoardID, @Stats, @ActionURL, @ClassID, @UserIP, " & _
                "@ClassID, @UserID, @CookiesID, @Now, @Now)")
        End If
        OnlineCount = CountOnline(0)
    End Sub

    ''' <summary>
    ''' Even indexes hold parameter names and odd indexes their string values; the four typed
    ''' parameters are added after them.
    ''' </summary>
    Private Sub SetOnlineParams(ByVal Values As Object())
        Dim i As Integer
        For i = 0 To Values.Length - 2 Step 2
            Db(CStr(Values(i)), SqlDbType.NVarChar) = CStr(Values(i + 1))
        Next
        Db("@BoardID", SqlDbType.Int) = BoardID
        Db("@ClassID", SqlDbType.Int) = ClassID
        Db("@UserID", SqlDbType.Int) = MemberID
        Db("@Now", SqlDbType.DateTime) = BBSNowTime
    End Sub

    ''' <summary>在线人数；InBoardID 大于 0 时只数在这个版块里的。</summary>
    Private Function CountOnline(ByVal InBoardID As Integer) As Integer
        ' With InBoardID 0, which every call here passes, all rows are counted.
        If InBoardID > 0 Then
            Db("@BoardID", SqlDbType.Int) = InBoardID
            Return IntOf(Db.ExecuteScalar("Select Count(*) From SysOnlineUser Where BoardID=@BoardID"))
        End If
        Return IntOf(Db.ExecuteScalar("Select Count(*) From SysOnlineUser"))
    End Function
#End Region

#Region "数据辅助（各部分共用）"
    Private _Db As Data.SqlDatabase

    ''' <summary>本对象共用的数据库对象：第一次用时建立，Dispose() 时释放。</summary>
    Private ReadOnly Property Db() As Data.SqlDatabase
        Get
            If _Db Is Nothing Then _Db = New Data.SqlDatabase
            Return _Db
        End Get
    End Property

    ''' <summary>由几个值组成的一行结果（列的类型随值），如 OneRow(1, UserID, UserName)。</summary>
    Private Shared Function OneRow(ByVal ParamArray Values() As Object) As DataRow()
        ' Each column takes the type of its value. For example, OneRow(1, 5, "a") gives Integer,
        ' Integer and String columns, while Nothing or DBNull becomes an empty String column.
        Dim Table As New DataTable("Result")
        Dim i As Integer
        For i = 0 To Values.Length - 1
            If Values(i) Is Nothing OrElse IsDBNull(Values(i)) Then
                Table.Columns.Add("Column" & i, GetType(String))
                ' The empty string is written back into the same array that Rows.Add then
                ' receives.
                Values(i) = ""
            Else
                Table.Columns.Add("Column" & i, Values(i).GetType())
            End If
        Next
        Table.Rows.Add(Values)
        Return New DataRow() {Table.Rows(0)}
    End Function

    ''' <summary>从前 PageIndex * PageSize 行中取出第 PageIndex 页的行。</summary>
    Private Shared Function PageRows(ByVal Rows As DataRow(), ByVal PageIndex As Integer, ByVal PageSize As Integer) As DataRow()
        ' PageIndex starts at 1. Page 3 of size 10 starts at row 20; with 25 rows it returns the
        ' last 5, and a page past the end returns an empty array.
        Dim StartNum As Integer = (PageIndex - 1) * PageSize
        If StartNum >= Rows.Length Then Return New DataRow() {}
        Dim Result(Math.Min(PageSize, Rows.Length - StartNum) - 1) As DataRow
        Array.Copy(Rows, StartNum, Result, 0, Result.Length)
        Return Result
    End Function

    ''' <summary>数据库的值转成 Integer：Nothing、DBNull、非数字为 0。</summary>
    Private Shared Function IntOf(ByVal Value As Object) As Integer
        ' A value that CInt cannot convert also becomes 0 instead of raising an error.
        If Value Is Nothing OrElse IsDBNull(Value) Then Return 0
        Try
            Return CInt(Value)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>数据库的值转成 String：Nothing、DBNull 为 ""。</summary>
    Private Shared Function StrOf(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
        Return CStr(Value)
    End Function

    Private Shared Function NotNull(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Return Value
    End Function

    ''' <summary>日期写成 "yyyy-MM-dd HH:mm:ss"；不是日期时为 ""。</summary>
    Private Shared Function FormatDate(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
        ' Date values are formatted directly; strings are parsed with Date.TryParse under the
        ' current culture.
        If TypeOf Value Is Date Then Return CDate(Value).ToString("yyyy-MM-dd HH:mm:ss")
        Dim D As Date
        If Date.TryParse(CStr(Value), D) Then Return D.ToString("yyyy-MM-dd HH:mm:ss")
        Return ""
    End Function

    Private Shared Function CutLeft(ByVal Value As String, ByVal Length As Integer) As String
        ' Value must not be Nothing; the callers here wrap it in NotNull first.
        If Value.Length > Length Then Return Value.Substring(0, Length)
        Return Value
    End Function

    ''' <summary>Name 是否在名单 List 里（逗号、竖线、空白或换行分开，不分大小写）。</summary>
    Private Shared Function InList(ByVal List As String, ByVal Name As String) As Boolean
        If List Is Nothing Or Name Is Nothing Or Name = "" Then Return False
        Dim Item As String
        ' The separators include the full-width comma, so "a，b" and "a | b" both list two names,
        ' and matching ignores case.
        For Each Item In List.Split(New Char() {","c, "|"c, " "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, "，"c}, StringSplitOptions.RemoveEmptyEntries)
            If String.Compare(Item.Trim(), Name, True) = 0 Then Return True
        Next
        Return False
    End Function
#End Region

End Class
End Namespace
