Imports System.Data
Imports System.Data.SqlClient

Namespace Components

''' <summary>
''' 贴子列表、发贴、编辑、回复、投票贴、贴子管理（固顶、锁定、精华、删除、转移）与搜索用到的数据。
''' 主题行（ListTopic、TopicTop、SearchResult）：0 ID，1 BoardID，2 标题，3 发贴人，4 发贴时间，5 查看，
''' 6 回复，7 UserID，8 IP，9 状态（1 精华，2 固顶，3 总固顶，4 锁定），10 是否投票，11 票数，
''' 12 最后回复人，13 最后回复时间，14 "颜色|粗体"，15 图标（"" 为无）。
''' </summary>
Partial Public Class Publics

    ''' <summary>
    ''' The column order fixes the indexes listed in the file summary. ListTopic, TopicTop and
    ''' SearchResult all select these columns, so their rows have the same shape.
    ''' </summary>
    Private Const TopicColumns As String = "ID, BoardID, Title, UserName, PostTime, Hits, ReplyNum, UserID, IP, State, IsVote, VoteNum, LastReplyUser, LastReplyTime, TitleStyle, Icon"

#Region "贴子列表"
    ''' <summary>版块的在线人数。</summary>
    Public Function OnlineCountData(ByVal BoardID As Integer) As Integer
        Return CountOnline(BoardID)
    End Function

    ''' <summary>版块的主题数。Digest 为 1 时数精华主题，否则数不固顶的主题（固顶的由 TopicTop 另列）。</summary>
    Public Function ListTopicCount(ByVal BoardID As Integer, ByVal Digest As Integer) As Integer
        Dim db As New Data.SqlDatabase
        db("@BoardID", SqlDbType.Int) = BoardID
        Dim Num As Integer
        If Digest = 1 Then
            ' The filter is the same one ListTopic uses for Digest=1, so the page count and the
            ' list agree.
            Num = IntOf(db.ExecuteScalar("Select Count(*) From BBSTopic Where BoardID=@BoardID And IsDigest=1"))
        Else
            ' Pinned topics (IsTop 1 or 2) are left out here just as in ListTopic, because
            ' TopicTop shows them separately.
            Num = IntOf(db.ExecuteScalar("Select Count(*) From BBSTopic Where BoardID=@BoardID And IsTop=0"))
        End If
        db.Dispose()
        Return Num
    End Function

    ''' <summary>
    ''' 第 PageIndex 页的主题（每页 PageSize 个），最后回复的在前。Digest 为 1 时只取精华主题，
    ''' 否则只取不固顶的主题。OrderType 保留（0）。
    ''' </summary>
    Public Function ListTopic(ByVal BoardID As Integer, ByVal PageIndex As Integer, ByVal PageSize As Integer, ByVal OrderType As Integer, ByVal Digest As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        If PageIndex < 1 Then PageIndex = 1
        ' The Top count covers every topic up to the end of the requested page. Page 2 with 25 per
        ' page fetches 50 rows for PageRows.
        Dim SQL As String = "Select Top " & (PageIndex * PageSize) & " " & TopicColumns & " From BBSTopic Where BoardID=@BoardID"
        If Digest = 1 Then
            SQL &= " And IsDigest=1"
        Else
            SQL &= " And IsTop=0"
        End If
        ' Topics with the newest activity come first. ID Desc breaks ties, so topics with equal
        ' reply times keep a fixed order across pages.
        SQL &= " Order By LastReplyTime Desc, ID Desc"
        db("@BoardID", SqlDbType.Int) = BoardID
        Dim Rows As DataRow() = db.GetDataRow(SQL)
        db.Dispose()
        Return PageRows(Rows, PageIndex, PageSize)
    End Function

    ''' <summary>置顶主题：先是各版的总固顶主题，再是本版的固顶主题。</summary>
    Public Function TopicTop(ByVal BoardID As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        db("@BoardID", SqlDbType.Int) = BoardID
        ' IsTop=2 rows come from any board, IsTop=1 rows only from this board. IsTop Desc puts
        ' every global-top topic ahead of the board's own pinned topics, and each group is ordered
        ' by latest reply.
        Dim Rows As DataRow() = db.GetDataRow("Select " & TopicColumns & " From BBSTopic Where IsTop=2 Or (IsTop=1 And BoardID=@BoardID) Order By IsTop Desc, LastReplyTime Desc, ID Desc")
        db.Dispose()
        Return Rows
    End Function
#End Region

#Region "发贴"
    ''' <summary>主题：0 标题，1 是否锁定（1 锁定）。</summary>
    Public Function GetPostData(ByVal BoardID As Integer, ByVal TopicID As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@TopicID", SqlDbType.Int) = TopicID
        ' Both the ID and the BoardID must match, so a topic ID from another board gives an empty
        ' array.
        Dim Rows As DataRow() = db.GetDataRow("Select Title, IsLock From BBSTopic Where ID=@TopicID And BoardID=@BoardID")
        db.Dispose()
        Return Rows
    End Function

    ''' <summary>
    ''' 编辑用的贴子：0 标题，1 内容（都已作 HTML 编码：Post 页把它们原样放进输入框的 value 与 textarea，
    ''' 浏览器显示、提交的是原来的文字），2 作者。
    ''' </summary>
    Public Function GetPostData(ByVal BoardID As Integer, ByVal TopicID As Integer, ByVal ReplyID As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@ReplyID", SqlDbType.Int) = ReplyID
        ' The post, its topic and its board must all match. A mismatch in any of them returns an
        ' empty array.
        Dim Rows As DataRow() = db.GetDataRow("Select Title, Content, UserName From BBSReply Where ID=@ReplyID And TopicID=@TopicID And BoardID=@BoardID")
        db.Dispose()
        If Rows.Length > 0 Then
            ' Convert.ToString turns a DBNull title or content into "" before encoding, so
            ' HtmlEncode never receives DBNull.
            Rows(0)(0) = System.Web.HttpUtility.HtmlEncode(Convert.ToString(Rows(0)(0)))
            Rows(0)(1) = System.Web.HttpUtility.HtmlEncode(Convert.ToString(Rows(0)(1)))
        End If
        Return Rows
    End Function

    ''' <summary>引用回复用的贴子：0 内容（已作 HTML 编码，Post 页把它放进 textarea），1 作者，2 发贴时间。</summary>
    Public Function GetPostData(ByVal ReplyID As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        db("@ReplyID", SqlDbType.Int) = ReplyID
        Dim Rows As DataRow() = db.GetDataRow("Select Content, UserName, PostTime From BBSReply Where ID=@ReplyID")
        db.Dispose()
        ' The post is found by ReplyID alone, without a topic or board check.
        If Rows.Length > 0 Then Rows(0)(0) = System.Web.HttpUtility.HtmlEncode(Convert.ToString(Rows(0)(0)))
        Return Rows
    End Function

    ''' <summary>发表新主题，返回主题ID。</summary>
    Public Function SavePostData(ByVal BoardID As Integer, ByVal UserID As Integer, ByVal UserName As String, ByVal IP As String, _
        ByVal Title As String, ByVal TitleStyle As String, ByVal Icon As String, ByVal Content As String, ByVal Length As Integer, ByVal ShowSign As Integer) As Integer
        ' Both public new-topic overloads go through SaveTopic. This one passes IsVote False and
        ' empty vote fields.
        Return SaveTopic(BoardID, UserID, UserName, IP, Title, TitleStyle, Icon, Content, Length, ShowSign, False, "", "", 0)
    End Function

    ''' <summary>发表投票主题：VoteItem 为 "选项1|选项2"，VoteNums 为 "0|0"，VoteType 1 为多选。返回主题ID。</summary>
    Public Function SavePostData(ByVal BoardID As Integer, ByVal UserID As Integer, ByVal UserName As String, ByVal IP As String, _
        ByVal Title As String, ByVal TitleStyle As String, ByVal Icon As String, ByVal Content As String, ByVal Length As Integer, ByVal ShowSign As Integer, _
        ByVal VoteItem As String, ByVal VoteNums As String, ByVal VoteType As Integer) As Integer
        Return SaveTopic(BoardID, UserID, UserName, IP, Title, TitleStyle, Icon, Content, Length, ShowSign, True, VoteItem, VoteNums, VoteType)
    End Function

    ''' <summary>回复主题 TopicID（Title 为主题的标题），返回主题ID。</summary>
    Public Function SavePostData(ByVal BoardID As Integer, ByVal TopicID As Integer, ByVal UserID As Integer, ByVal UserName As String, ByVal IP As String, _
        ByVal Title As String, ByVal Icon As String, ByVal Content As String, ByVal Length As Integer, ByVal ShowSign As Integer) As Integer
        Dim db As New Data.SqlDatabase
        ' One timestamp is used for both the reply row and the topic's LastReplyTime, so the two
        ' match exactly.
        Dim NowTime As DateTime = DateTime.Now
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@Title", SqlDbType.NVarChar) = TopicUnQuote(Title)
        db("@Content", SqlDbType.NText) = TopicUnQuote(Content)
        db("@UserID", SqlDbType.Int) = UserID
        db("@UserName", SqlDbType.NVarChar) = UserName
        db("@PostTime", SqlDbType.DateTime) = NowTime
        db("@IP", SqlDbType.NVarChar) = IP
        db("@Length", SqlDbType.Int) = Length
        db("@Icon", SqlDbType.NVarChar) = TopicUnQuote(Icon)
        db("@ShowSign", SqlDbType.Int) = ShowSign
        ' IsTopic 0 marks the row as a reply rather than the first post.
        db.ExecuteUpdate("Insert Into BBSReply (TopicID, BoardID, Title, Content, UserID, UserName, PostTime, IP, Length, Icon, ShowSign, IsTopic) " & _
            "Values (@TopicID, @BoardID, @Title, @Content, @UserID, @UserName, @PostTime, @IP, @Length, @Icon, @ShowSign, 0)")
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@UserName", SqlDbType.NVarChar) = UserName
        db("@PostTime", SqlDbType.DateTime) = NowTime
        ' ReplyNum is increased here, while TopicSet_DelArticle recounts it from the remaining
        ' rows.
        db.ExecuteUpdate("Update BBSTopic Set ReplyNum=ReplyNum+1, LastReplyUser=@UserName, LastReplyTime=@PostTime Where ID=@TopicID")
        db("@UserID", SqlDbType.Int) = UserID
        ' A reply is rewarded with +1 post, +1 money and +1 point. TopicUserGrade runs afterwards,
        ' so it reads the new PostNum.
        db.ExecuteUpdate("Update UserData Set PostNum=PostNum+1, Moneys=Moneys+1, Points=Points+1 Where UserID=@UserID")
        TopicUserGrade(db, UserID)
        db("@TopicID", SqlDbType.Int) = TopicID
        ' IsTop is read to set the cache scope: a global-top (2) topic appears in every board's
        ' pinned list, so every board's pinned cache must be dropped.
        Dim IsTop As Integer = IntOf(db.ExecuteScalar("Select IsTop From BBSTopic Where ID=@TopicID"))
        db.Dispose()
        DropTopicCache(BoardID, IsTop = 2)
        Return TopicID
    End Function

    ''' <summary>发贴前查看主题：0 标题，1 是否锁定（1 锁定），2 作者。</summary>
    Public Function SavePostTopicChkLock(ByVal BoardID As Integer, ByVal TopicID As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@TopicID", SqlDbType.Int) = TopicID
        Dim Rows As DataRow() = db.GetDataRow("Select Title, IsLock, UserName From BBSTopic Where ID=@TopicID And BoardID=@BoardID")
        db.Dispose()
        Return Rows
    End Function

    ''' <summary>要编辑的贴子：0 为 1 时它是主题的第一贴。没有这个贴子时转到错误 24。</summary>
    Public Function SavePostEdit(ByVal ReplyID As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        db("@ReplyID", SqlDbType.Int) = ReplyID
        Dim Rows As DataRow() = db.GetDataRow("Select IsTopic, UserName From BBSReply Where ID=@ReplyID")
        db.Dispose()
        ' A missing post is handed to GoToErr(24).
        If Rows.Length = 0 Then GoToErr(24)
        Return Rows
    End Function

    ''' <summary>
    ''' 保存编辑：贴子的标题、内容、图标；MainTid 为 1（第一贴）时主题的标题和图标也改。
    ''' 编辑别人的贴子要有编辑别人贴子的权限（管理员、本版版主也可以）。
    ''' </summary>
    Public Sub SavePostEdit(ByVal BoardID As Integer, ByVal TopicID As Integer, ByVal ReplyID As Integer, ByVal Title As String, _
        ByVal Content As String, ByVal Length As Integer, ByVal Icon As String, ByVal MainTid As Integer)
        Dim db As New Data.SqlDatabase
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@ReplyID", SqlDbType.Int) = ReplyID
        ' The post must belong to the given topic and board. Its author is used for the permission
        ' check below.
        Dim Rows As DataRow() = db.GetDataRow("Select UserName From BBSReply Where ID=@ReplyID And TopicID=@TopicID And BoardID=@BoardID")
        If Rows.Length = 0 Then
            db.Dispose()
            GoToErr(24)
        End If
        ' Editing one's own post needs no further right. For someone else's post, IsAdmin,
        ' FoundManage() or ClassSetting(18)=1 must hold, otherwise the call goes to GoToErr(23).
        If CStr(Rows(0)(0)) <> MemberName Then
            If Not (IsAdmin Or FoundManage() Or CInt(ClassSetting(18)) = 1) Then
                db.Dispose()
                GoToErr(23)
            End If
        End If
        ' Title and Icon are unquoted once and reused for both the post and, for a first post, the
        ' topic row.
        Title = TopicUnQuote(Title)
        Icon = TopicUnQuote(Icon)
        db("@ReplyID", SqlDbType.Int) = ReplyID
        db("@Title", SqlDbType.NVarChar) = Title
        db("@Content", SqlDbType.NText) = TopicUnQuote(Content)
        db("@Length", SqlDbType.Int) = Length
        db("@Icon", SqlDbType.NVarChar) = Icon
        db("@EditUser", SqlDbType.NVarChar) = MemberName
        db("@EditTime", SqlDbType.DateTime) = DateTime.Now
        ' EditUser and EditTime record who last edited the post and when.
        db.ExecuteUpdate("Update BBSReply Set Title=@Title, Content=@Content, Length=@Length, Icon=@Icon, EditUser=@EditUser, EditTime=@EditTime Where ID=@ReplyID")
        If MainTid = 1 Then
            db("@TopicID", SqlDbType.Int) = TopicID
            db("@Title", SqlDbType.NVarChar) = Title
            db("@Icon", SqlDbType.NVarChar) = Icon
            db("@Length", SqlDbType.Int) = Length
            db.ExecuteUpdate("Update BBSTopic Set Title=@Title, Icon=@Icon, Length=@Length Where ID=@TopicID")
            db("@TopicID", SqlDbType.Int) = TopicID
            db("@Title", SqlDbType.NVarChar) = Title
            ' Replies carry the topic title (SavePostData stores it on each reply), so renaming
            ' the first post rewrites the title on every IsTopic=0 row of the topic.
            db.ExecuteUpdate("Update BBSReply Set Title=@Title Where TopicID=@TopicID And IsTopic=0")
            ' The SmallBoard_ cache of the board's parent category is dropped, because a renamed
            ' first post changes the topic's title and icon.
            Cache.DelCache("SmallBoard_" & ParentBoardID(db, BoardID))
            db("@TopicID", SqlDbType.Int) = TopicID
            Dim IsTop As Integer = IntOf(db.ExecuteScalar("Select IsTop From BBSTopic Where ID=@TopicID"))
            ' As in the reply path, a global-top topic drops every board's pinned cache.
            DropTopicCache(BoardID, IsTop = 2)
        End If
        db.Dispose()
    End Sub

    ''' <summary>版块的上级分区ID（没有这个版块时为 0）。</summary>
    Public Function SavePostGetParentBoardID(ByVal BoardID As Integer) As Integer
        Dim db As New Data.SqlDatabase
        ' A short-lived database object is used just for the lookup done by ParentBoardID.
        Dim ParentID As Integer = ParentBoardID(db, BoardID)
        db.Dispose()
        Return ParentID
    End Function

    ''' <summary>新主题（可带投票）：主题、第一贴、投票，再更新会员的统计。</summary>
    Private Function SaveTopic(ByVal BoardID As Integer, ByVal UserID As Integer, ByVal UserName As String, ByVal IP As String, _
        ByVal Title As String, ByVal TitleStyle As String, ByVal Icon As String, ByVal Content As String, ByVal Length As Integer, ByVal ShowSign As Integer, _
        ByVal IsVote As Boolean, ByVal VoteItem As String, ByVal VoteNums As String, ByVal VoteType As Integer) As Integer
        Dim db As New Data.SqlDatabase
        Dim NowTime As DateTime = DateTime.Now
        Title = TopicUnQuote(Title)
        Icon = TopicUnQuote(Icon)
        ' TitleStyle is stored as "color|bold". If the string has no "|", then "|0" is appended,
        ' so "red" becomes "red|0" and "" becomes "|0".
        If InStr(TitleStyle, "|") = 0 Then TitleStyle = TitleStyle & "|0"
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@Title", SqlDbType.NVarChar) = Title
        db("@UserName", SqlDbType.NVarChar) = UserName
        db("@PostTime", SqlDbType.DateTime) = NowTime
        db("@UserID", SqlDbType.Int) = UserID
        db("@IP", SqlDbType.NVarChar) = IP
        db("@IsVote", SqlDbType.Int) = IIf(IsVote, 1, 0)
        db("@TitleStyle", SqlDbType.NVarChar) = TitleStyle
        db("@Icon", SqlDbType.NVarChar) = Icon
        db("@Length", SqlDbType.Int) = Length
        ' The insert and SCOPE_IDENTITY run in one batch, so the scalar result is the new topic's
        ' ID. LastReplyUser and LastReplyTime start as the poster and the post time, so the topic
        ' sorts to the top of the board's list right away.
        Dim TopicID As Integer = IntOf(db.ExecuteScalar("Insert Into BBSTopic (BoardID, Title, UserName, PostTime, Hits, ReplyNum, UserID, IP, State, IsVote, VoteNum, LastReplyUser, LastReplyTime, TitleStyle, Icon, IsDigest, IsLock, IsTop, Length) " & _
            "Values (@BoardID, @Title, @UserName, @PostTime, 0, 0, @UserID, @IP, 0, @IsVote, 0, @UserName, @PostTime, @TitleStyle, @Icon, 0, 0, 0, @Length); Select SCOPE_IDENTITY()"))
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@Title", SqlDbType.NVarChar) = Title
        db("@Content", SqlDbType.NText) = TopicUnQuote(Content)
        db("@UserID", SqlDbType.Int) = UserID
        db("@UserName", SqlDbType.NVarChar) = UserName
        db("@PostTime", SqlDbType.DateTime) = NowTime
        db("@IP", SqlDbType.NVarChar) = IP
        db("@Length", SqlDbType.Int) = Length
        db("@Icon", SqlDbType.NVarChar) = Icon
        db("@ShowSign", SqlDbType.Int) = ShowSign
        ' The first post is stored in BBSReply with IsTopic 1, using the same time and title as
        ' the topic row.
        db.ExecuteUpdate("Insert Into BBSReply (TopicID, BoardID, Title, Content, UserID, UserName, PostTime, IP, Length, Icon, ShowSign, IsTopic) " & _
            "Values (@TopicID, @BoardID, @Title, @Content, @UserID, @UserName, @PostTime, @IP, @Length, @Icon, @ShowSign, 1)")
        If IsVote Then
            db("@TopicID", SqlDbType.Int) = TopicID
            db("@VoteItem", SqlDbType.NText) = TopicUnQuote(VoteItem)
            db("@VoteNums", SqlDbType.NVarChar) = VoteNums
            db("@VoteType", SqlDbType.Int) = VoteType
            db("@AddTime", SqlDbType.DateTime) = NowTime
            ' The vote record starts with VoteCount 0, and VoteNums is stored exactly as the
            ' caller built it.
            db.ExecuteUpdate("Insert Into BBSVote (TopicID, VoteItem, VoteNums, VoteType, VoteCount, AddTime) Values (@TopicID, @VoteItem, @VoteNums, @VoteType, 0, @AddTime)")
        End If
        db("@UserID", SqlDbType.Int) = UserID
        ' A new topic earns +1 topic, +1 post, +3 money, +2 points and +1 charm, which is more
        ' than a reply earns.
        db.ExecuteUpdate("Update UserData Set TopicNum=TopicNum+1, PostNum=PostNum+1, Moneys=Moneys+3, Points=Points+2, Charm=Charm+1 Where UserID=@UserID")
        TopicUserGrade(db, UserID)
        db.Dispose()
        ' A new topic always starts with IsTop 0, so only this board's caches are dropped.
        DropTopicCache(BoardID, False)
        Return TopicID
    End Function
#End Region

#Region "贴子管理"
    ''' <summary>
    ''' 一行：0 为 1 时找不到贴子，1 主题标题，2 作者（ReplyID 大于 0 时为这个回复的作者，否则为主题作者），
    ''' 3 版块的上级分区ID。
    ''' </summary>
    Public Function TopicSet_GetTitleAndUserName(ByVal BoardID As Integer, ByVal TopicID As Integer, ByVal ReplyID As Integer, ByVal IsTopic As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        ' The result is built in memory, so it always holds exactly one row with these four
        ' columns, even when nothing is found.
        Dim Table As New DataTable
        Table.Columns.Add("NotFound", GetType(Integer))
        Table.Columns.Add("Title", GetType(String))
        Table.Columns.Add("UserName", GetType(String))
        Table.Columns.Add("ParentID", GetType(Integer))
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@TopicID", SqlDbType.Int) = TopicID
        Dim Topic As DataRow() = db.GetDataRow("Select Title, UserName From BBSTopic Where ID=@TopicID And BoardID=@BoardID")
        Dim Found As Boolean = Topic.Length > 0
        Dim Title As String = "", UserName As String = ""
        If Found Then
            Title = CStr(Topic(0)(0))
            UserName = CStr(Topic(0)(1))
            ' When ReplyID is above 0, the post must belong to this topic. A mismatch sets Found
            ' to False, but the topic's title and author already read stay in the row.
            If ReplyID > 0 Then
                db("@TopicID", SqlDbType.Int) = TopicID
                db("@ReplyID", SqlDbType.Int) = ReplyID
                Dim Reply As DataRow() = db.GetDataRow("Select UserName From BBSReply Where ID=@ReplyID And TopicID=@TopicID")
                If Reply.Length = 0 Then
                    Found = False
                Else
                    UserName = CStr(Reply(0)(0))
                End If
            End If
        End If
        ' The parent category is looked up whether or not the topic was found.
        Dim ParentID As Integer = ParentBoardID(db, BoardID)
        db.Dispose()
        ' Column 0 is 0 when the topic was found and 1 when it was not.
        Table.Rows.Add(New Object() {IIf(Found, 0, 1), Title, UserName, ParentID})
        Return TopicSetRows(Table)
    End Function

    ''' <summary>固顶：改之前的固顶状态，0 不固顶，1 固顶，2 总固顶（总固顶的不改）。</summary>
    Public Function TopicSet_Top(ByVal BoardID As Integer, ByVal TopicID As Integer, ByVal IsTop As Integer) As Integer
        Dim Old As Integer = TopicFlag(BoardID, TopicID, "IsTop")
        ' Example: Old 2 with a request of 0 changes nothing and returns 2. Old 0 with a request
        ' of 1 sets 1 and returns 0. The caller works out what happened from the returned old
        ' state.
        If Old <> 2 And Old <> IsTop Then SetTopicFlag(BoardID, TopicID, "IsTop", IsTop)
        Return Old
    End Function

    ''' <summary>总固顶：改之前的固顶状态，0 不固顶，1 固顶（不改），2 总固顶。</summary>
    Public Function TopicSet_AllTop(ByVal BoardID As Integer, ByVal TopicID As Integer, ByVal IsAllTop As Integer) As Integer
        Dim Old As Integer = TopicFlag(BoardID, TopicID, "IsTop")
        ' Only 0→2 and 2→0 are written. A topic with an ordinary top flag (1) is never changed,
        ' and requesting 1 when Old is already 2 does nothing.
        If Old <> 1 Then
            If IsAllTop = 1 And Old = 0 Then SetTopicFlag(BoardID, TopicID, "IsTop", 2)
            If IsAllTop = 0 And Old = 2 Then SetTopicFlag(BoardID, TopicID, "IsTop", 0)
        End If
        Return Old
    End Function

    ''' <summary>锁定或解锁：1 为已经是这个状态（不改），0 为改好了。</summary>
    Public Function TopicSet_Lock(ByVal BoardID As Integer, ByVal TopicID As Integer, ByVal IsLock As Integer) As Integer
        Dim Old As Integer = TopicFlag(BoardID, TopicID, "IsLock")
        ' When the state is already the requested one, the method returns 1 without writing.
        If Old = IsLock Then Return 1
        SetTopicFlag(BoardID, TopicID, "IsLock", IsLock)
        Return 0
    End Function

    ''' <summary>精华：改之前的精华状态（1 精华），作者的精华数随之增减。</summary>
    Public Function TopicSet_Digest(ByVal BoardID As Integer, ByVal TopicID As Integer, ByVal IsDigest As Integer) As Integer
        Dim Old As Integer = TopicFlag(BoardID, TopicID, "IsDigest")
        ' The author's count changes only when the flag actually changes, so repeating the same
        ' request never counts twice.
        If Old <> IsDigest Then
            SetTopicFlag(BoardID, TopicID, "IsDigest", IsDigest)
            Dim db As New Data.SqlDatabase
            db("@TopicID", SqlDbType.Int) = TopicID
            ' The author is read from the topic row by ID, and the author's DigestNum is adjusted
            ' by name.
            Dim UserName As Object = db.ExecuteScalar("Select UserName From BBSTopic Where ID=@TopicID")
            db("@UserName", SqlDbType.NVarChar) = CStr(UserName)
            If IsDigest = 1 Then
                db.ExecuteUpdate("Update UserData Set DigestNum=DigestNum+1 Where UserName=@UserName")
            Else
                ' The DigestNum>0 guard keeps the count from going below zero.
                db.ExecuteUpdate("Update UserData Set DigestNum=DigestNum-1 Where UserName=@UserName And DigestNum>0")
            End If
            db.Dispose()
        End If
        Return Old
    End Function

    ''' <summary>按锁定、总固顶、固顶、精华的先后定下主题的显示状态（标题前的图片），并清掉列表缓存。</summary>
    Public Sub TopicSet_SetTitleImg(ByVal BoardID As Integer, ByVal TopicID As Integer)
        Dim db As New Data.SqlDatabase
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@TopicID", SqlDbType.Int) = TopicID
        Dim Rows As DataRow() = db.GetDataRow("Select IsLock, IsTop, IsDigest From BBSTopic Where ID=@TopicID And BoardID=@BoardID")
        If Rows.Length > 0 Then
            Dim State As Integer = 0
            ' The checks run in priority order: lock, then global top, then top, then digest. A
            ' locked digest topic gets 4, and a pinned digest topic gets 2.
            If CInt(Rows(0)(0)) = 1 Then
                State = 4
            ElseIf CInt(Rows(0)(1)) = 2 Then
                State = 3
            ElseIf CInt(Rows(0)(1)) = 1 Then
                State = 2
            ElseIf CInt(Rows(0)(2)) = 1 Then
                State = 1
            End If
            db("@TopicID", SqlDbType.Int) = TopicID
            db("@State", SqlDbType.Int) = State
            db.ExecuteUpdate("Update BBSTopic Set State=@State Where ID=@TopicID")
        End If
        db.Dispose()
        ' AllBoards is True because the topic may be global-top and listed in every board's pinned
        ' cache.
        DropTopicCache(BoardID, True)
    End Sub

    ''' <summary>删除主题和它的全部贴子、投票、收藏，更新会员的统计。</summary>
    Public Sub TopicSet_DelTopic(ByVal BoardID As Integer, ByVal TopicID As Integer, ByVal UserName As String)
        Dim db As New Data.SqlDatabase
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@TopicID", SqlDbType.Int) = TopicID
        ' The author and digest flag for TopicDelete come from this topic row. A topic not in
        ' BoardID ends the call quietly.
        Dim Topic As DataRow() = db.GetDataRow("Select UserName, IsDigest From BBSTopic Where ID=@TopicID And BoardID=@BoardID")
        If Topic.Length = 0 Then
            db.Dispose()
            Exit Sub
        End If
        ' TopicDelete reuses this db and its parameters.
        TopicDelete(db, TopicID, CStr(Topic(0)(0)), CInt(Topic(0)(1)))
        db.Dispose()
        DropTopicCache(BoardID, True)
    End Sub

    ''' <summary>删除一个回复（第一贴则删除整个主题），更新主题与会员的统计。</summary>
    Public Sub TopicSet_DelArticle(ByVal BoardID As Integer, ByVal TopicID As Integer, ByVal ReplyID As Integer, ByVal UserName As String)
        Dim db As New Data.SqlDatabase
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@ReplyID", SqlDbType.Int) = ReplyID
        ' The post must match the given topic and board. IsTopic tells whether it is the first
        ' post.
        Dim Reply As DataRow() = db.GetDataRow("Select UserName, IsTopic From BBSReply Where ID=@ReplyID And TopicID=@TopicID And BoardID=@BoardID")
        If Reply.Length = 0 Then
            db.Dispose()
            GoToErr(5)
        End If
        ' Deleting the first post deletes the whole topic through TopicSet_DelTopic, and the
        ' method returns right after.
        If CInt(Reply(0)(1)) = 1 Then
            db.Dispose()
            TopicSet_DelTopic(BoardID, TopicID, UserName)
            Exit Sub
        End If
        db("@ReplyID", SqlDbType.Int) = ReplyID
        db.ExecuteUpdate("Delete From BBSReply Where ID=@ReplyID")
        db("@UserName", SqlDbType.NVarChar) = CStr(Reply(0)(0))
        ' The post's author gets +1 deleted post and −1 post, and PostNum is not allowed to go
        ' below zero.
        db.ExecuteUpdate("Update UserData Set DeletedNum=DeletedNum+1 Where UserName=@UserName")
        db("@UserName", SqlDbType.NVarChar) = CStr(Reply(0)(0))
        db.ExecuteUpdate("Update UserData Set PostNum=PostNum-1 Where UserName=@UserName And PostNum>0")
        db("@TopicID", SqlDbType.Int) = TopicID
        ' ReplyNum is recounted from the remaining replies instead of decremented, which corrects
        ' any drift.
        Dim ReplyNum As Integer = IntOf(db.ExecuteScalar("Select Count(*) From BBSReply Where TopicID=@TopicID And IsTopic=0"))
        db("@TopicID", SqlDbType.Int) = TopicID
        ' This query includes the first post, so if no replies remain, the last-reply fields fall
        ' back to the first post's author and time. The Else branch runs only when the topic has
        ' no BBSReply rows at all.
        Dim Last As DataRow() = db.GetDataRow("Select Top 1 UserName, PostTime From BBSReply Where TopicID=@TopicID Order By PostTime Desc, ID Desc")
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@ReplyNum", SqlDbType.Int) = ReplyNum
        If Last.Length > 0 Then
            db("@LastReplyUser", SqlDbType.NVarChar) = CStr(Last(0)(0))
            db("@LastReplyTime", SqlDbType.DateTime) = Last(0)(1)
            db.ExecuteUpdate("Update BBSTopic Set ReplyNum=@ReplyNum, LastReplyUser=@LastReplyUser, LastReplyTime=@LastReplyTime Where ID=@TopicID")
        Else
            db.ExecuteUpdate("Update BBSTopic Set ReplyNum=@ReplyNum Where ID=@TopicID")
        End If
        db.Dispose()
        DropTopicCache(BoardID, True)
    End Sub

    ''' <summary>给会员加减金钱、积分、魅力（负数为减）。</summary>
    Public Sub TopicSet_UpdateUser(ByVal UserName As String, ByVal Moneys As Integer, ByVal Points As Integer, ByVal Charm As Integer)
        Dim db As New Data.SqlDatabase
        db("@UserName", SqlDbType.NVarChar) = UserName
        db("@Moneys", SqlDbType.Int) = Moneys
        db("@Points", SqlDbType.Int) = Points
        db("@Charm", SqlDbType.Int) = Charm
        ' Negative values subtract, and unlike the other counter updates in this file there is no
        ' lower limit.
        db.ExecuteUpdate("Update UserData Set Moneys=Moneys+@Moneys, Points=Points+@Points, Charm=Charm+@Charm Where UserName=@UserName")
        db.Dispose()
    End Sub

    ''' <summary>记下前台版块管理的操作（SystemLog 类型 1）。</summary>
    Public Sub TopicSet_InsertLog(ByVal Content As String, ByVal BoardID As Integer, ByVal UserName As String, ByVal IP As String)
        Dim db As New Data.SqlDatabase
        db("@LogContent", SqlDbType.NText) = Content
        db("@AddTime", SqlDbType.DateTime) = DateTime.Now
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@UserName", SqlDbType.NVarChar) = UserName
        db("@LogIP", SqlDbType.NVarChar) = IP
        ' LogType 1 marks these entries as front-end board management. The time comes from the web
        ' server clock.
        db.ExecuteUpdate("Insert Into SystemLog (LogContent, AddTime, BoardID, UserName, LogType, LogIP) Values (@LogContent, @AddTime, @BoardID, @UserName, 1, @LogIP)")
        db.Dispose()
    End Sub

    ''' <summary>
    ''' 把主题（连同贴子、收藏）转到版块 ToBoardID，返回目标版块的上级分区ID。
    ''' 目标不存在转到错误 10，是分区转到错误 66，找不到主题转到错误 5。
    ''' </summary>
    Public Function TopicSet_MoveTopic(ByVal BoardID As Integer, ByVal TopicID As Integer, ByVal ToBoardID As Integer) As Integer
        Dim db As New Data.SqlDatabase
        db("@ToBoardID", SqlDbType.Int) = ToBoardID
        Dim ToBoard As DataRow() = db.GetDataRow("Select ParentID From Board Where BoardID=@ToBoardID")
        If ToBoard.Length = 0 Then
            db.Dispose()
            GoToErr(10)
        End If
        Dim ToParentID As Integer = CInt(ToBoard(0)(0))
        ' A ParentID of 0 marks a top-level category, which cannot hold topics, so the move goes
        ' to GoToErr(66).
        If ToParentID = 0 Then
            db.Dispose()
            GoToErr(66)
        End If
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@ToBoardID", SqlDbType.Int) = ToBoardID
        ' The number of affected rows serves as the existence check: 0 means no such topic in
        ' BoardID, which goes to GoToErr(5).
        If db.ExecuteUpdate("Update BBSTopic Set BoardID=@ToBoardID Where ID=@TopicID And BoardID=@BoardID") = 0 Then
            db.Dispose()
            GoToErr(5)
        End If
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@ToBoardID", SqlDbType.Int) = ToBoardID
        db.ExecuteUpdate("Update BBSReply Set BoardID=@ToBoardID Where TopicID=@TopicID")
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@ToBoardID", SqlDbType.Int) = ToBoardID
        ' Favourites are moved with the topic so their stored board ID stays right. Votes are
        ' keyed by TopicID only and need no change.
        db.ExecuteUpdate("Update FavList Set BoardID=@ToBoardID Where TopicID=@TopicID")
        Dim FromParentID As Integer = ParentBoardID(db, BoardID)
        db.Dispose()
        ' Only the source board's parent SmallBoard_ cache is dropped here, while the target's
        ' parent ID is returned to the caller.
        Cache.DelCache("SmallBoard_" & FromParentID)
        ' The source board clears every board's pinned cache, because the moved topic may have
        ' been global-top. The target board clears only its own caches.
        DropTopicCache(BoardID, True)
        DropTopicCache(ToBoardID, False)
        Return ToParentID
    End Function
#End Region

#Region "搜索"
    ''' <summary>
    ''' 搜索结果的主题数。SearchValue：1 今日有贴的主题，2 UserName 发表或回复过的主题，3 精华主题，
    ''' 4 按关键字（空格分开的词都要有）。IsBoard 为 1 时只搜 BoardList（逗号分开的版块ID）；
    ''' TopicOnly 为 1 时只搜主题的第一贴，否则回复也搜；Days 大于 0 时只搜这些天内发表的；
    ''' TitleOnly 为 1 时只搜标题，否则标题和内容。
    ''' </summary>
    Public Function SearchReCount(ByVal UserName As String, ByVal KeyWord As String, ByVal BoardList As String, ByVal SearchValue As Integer, _
        ByVal IsBoard As Integer, ByVal TopicOnly As Integer, ByVal Days As Integer, ByVal TitleOnly As Integer) As Integer
        Dim db As New Data.SqlDatabase
        ' SearchReCount and SearchResult build the same Where clause from the same arguments, so
        ' the page count matches the result list.
        Dim Where As String = TopicSearchWhere(db, UserName, KeyWord, BoardList, SearchValue, IsBoard, TopicOnly, Days, TitleOnly)
        Dim Num As Integer = IntOf(db.ExecuteScalar("Select Count(*) From BBSTopic Where " & Where))
        db.Dispose()
        Return Num
    End Function

    ''' <summary>第 PageIndex 页的搜索结果（主题行，最后回复的在前）；条件同 SearchReCount。OrderType 保留（0）。</summary>
    Public Function SearchResult(ByVal UserName As String, ByVal KeyWord As String, ByVal BoardList As String, ByVal SearchValue As Integer, _
        ByVal IsBoard As Integer, ByVal TopicOnly As Integer, ByVal Days As Integer, ByVal TitleOnly As Integer, _
        ByVal PageIndex As Integer, ByVal PageSize As Integer, ByVal OrderType As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        If PageIndex < 1 Then PageIndex = 1
        Dim Where As String = TopicSearchWhere(db, UserName, KeyWord, BoardList, SearchValue, IsBoard, TopicOnly, Days, TitleOnly)
        ' Results use the shared topic columns. Page arithmetic and tie-breaking are the same as
        ' in ListTopic.
        Dim Rows As DataRow() = db.GetDataRow("Select Top " & (PageIndex * PageSize) & " " & TopicColumns & " From BBSTopic Where " & Where & " Order By LastReplyTime Desc, ID Desc")
        db.Dispose()
        Return PageRows(Rows, PageIndex, PageSize)
    End Function

    ''' <summary>搜索条件（值都作为参数加到 db 上）。</summary>
    Private Function TopicSearchWhere(ByVal db As Data.SqlDatabase, ByVal UserName As String, ByVal KeyWord As String, ByVal BoardList As String, ByVal SearchValue As Integer, _
        ByVal IsBoard As Integer, ByVal TopicOnly As Integer, ByVal Days As Integer, ByVal TitleOnly As Integer) As String
        Dim Where As String
        Select Case SearchValue
            Case 1
                ' "Today" means any reply time at or after midnight of the server's date, so a
                ' topic posted earlier but replied to today is included.
                db("@Today", SqlDbType.DateTime) = DateTime.Today
                Where = "LastReplyTime>=@Today"
            Case 2
                db("@UserName", SqlDbType.NVarChar) = UserName
                ' The topic matches if the user started it or replied in it.
                Where = "(UserName=@UserName Or ID In (Select TopicID From BBSReply Where UserName=@UserName))"
            Case 3
                Where = "IsDigest=1"
            Case Else
                ' The branch starts with 1=1 so each condition can be added as " And ...". Board,
                ' day and title/first-post options apply only in this keyword branch, not to
                ' SearchValue 1, 2 or 3.
                Where = "1=1"
                ' Words are split on single spaces, and empty pieces from doubled spaces are
                ' skipped. At most 10 words are used, so "vb  net" gives @Key0='%vb%' and
                ' @Key1='%net%', and every word must match.
                Dim Words() As String = Split(Trim(KeyWord), " ")
                Dim i, n As Integer
                n = 0
                For i = 0 To Words.Length - 1
                    If Words(i) <> "" And n < 10 Then
                        Dim P As String = "@Key" & n
                        db(P, SqlDbType.NVarChar) = "%" & Words(i) & "%"
                        ' TitleOnly takes precedence. TopicOnly then searches the title or the
                        ' first post's content. Otherwise the title or the content of any post in
                        ' the topic is searched.
                        If TitleOnly = 1 Then
                            Where &= " And Title Like " & P
                        ElseIf TopicOnly = 1 Then
                            Where &= " And (Title Like " & P & " Or ID In (Select TopicID From BBSReply Where IsTopic=1 And Content Like " & P & "))"
                        Else
                            Where &= " And (Title Like " & P & " Or ID In (Select TopicID From BBSReply Where Content Like " & P & "))"
                        End If
                        n += 1
                    End If
                Next
                If IsBoard = 1 Then
                    Dim Boards As String = ""
                    Dim Ids() As String = Split(BoardList, ",")
                    n = 0
                    For i = 0 To Ids.Length - 1
                        ' A board ID is used only if it is numeric, shorter than 10 characters and
                        ' greater than 0. Each accepted ID becomes its own parameter, @Board0,
                        ' @Board1 and so on.
                        If Model.Text.IsNumeric(Ids(i)) And Len(Ids(i)) < 10 Then
                            If CInt(Ids(i)) > 0 Then
                                If Boards <> "" Then Boards &= ","
                                Boards &= "@Board" & n
                                db("@Board" & n, SqlDbType.Int) = CInt(Ids(i))
                                n += 1
                            End If
                        End If
                    Next
                    ' When board filtering is on but no ID survives, 1=0 makes the search return
                    ' nothing rather than every board.
                    If Boards = "" Then
                        Where &= " And 1=0"
                    Else
                        Where &= " And BoardID In (" & Boards & ")"
                    End If
                End If
                If Days > 0 Then
                    ' The cut-off is measured from the current time, so Days 7 keeps topics posted
                    ' within the last 7×24 hours.
                    db("@Since", SqlDbType.DateTime) = DateTime.Now.AddDays(-Days)
                    Where &= " And PostTime>=@Since"
                End If
        End Select
        Return Where
    End Function
#End Region

#Region "内部"
    ''' <summary>SavePost 用 CheckStr 加倍的单引号还原（值作为参数保存，不需要加倍）。</summary>
    Private Shared Function TopicUnQuote(ByVal Str As String) As String
        ' A Nothing input gives "". Example: "it''s" becomes "it's".
        If Str Is Nothing Then Return ""
        Return Str.Replace("''", "'")
    End Function

    Private Shared Function TopicSetRows(ByVal Table As DataTable) As DataRow()
        ' The array is sized from the row count. An empty table gives Rows(-1), a zero-length
        ' array.
        Dim Rows(Table.Rows.Count - 1) As DataRow
        Table.Rows.CopyTo(Rows, 0)
        Return Rows
    End Function

    Private Function ParentBoardID(ByVal db As Data.SqlDatabase, ByVal BoardID As Integer) As Integer
        db("@BoardID", SqlDbType.Int) = BoardID
        ' ParentBoardID sets @BoardID on the caller's db, overwriting any earlier value of that
        ' parameter.
        Return IntOf(db.ExecuteScalar("Select ParentID From Board Where BoardID=@BoardID"))
    End Function

    ''' <summary>主题的一个标记（IsTop、IsLock、IsDigest）；找不到主题时转到错误 5。</summary>
    Private Function TopicFlag(ByVal BoardID As Integer, ByVal TopicID As Integer, ByVal Column As String) As Integer
        Dim db As New Data.SqlDatabase
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@TopicID", SqlDbType.Int) = TopicID
        ' Column is placed straight into the SQL text. The callers in this file pass only IsTop,
        ' IsLock or IsDigest.
        Dim Rows As DataRow() = db.GetDataRow("Select " & Column & " From BBSTopic Where ID=@TopicID And BoardID=@BoardID")
        db.Dispose()
        ' A missing topic is handed to GoToErr(5).
        If Rows.Length = 0 Then GoToErr(5)
        Return CInt(Rows(0)(0))
    End Function

    Private Sub SetTopicFlag(ByVal BoardID As Integer, ByVal TopicID As Integer, ByVal Column As String, ByVal Value As Integer)
        Dim db As New Data.SqlDatabase
        db("@BoardID", SqlDbType.Int) = BoardID
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@Value", SqlDbType.Int) = Value
        ' Like TopicFlag, this requires both the ID and the BoardID to match. It writes any value
        ' it is given, with no check.
        db.ExecuteUpdate("Update BBSTopic Set " & Column & "=@Value Where ID=@TopicID And BoardID=@BoardID")
        db.Dispose()
    End Sub

    ''' <summary>删除一个主题的全部数据；作者的主题数减一、被删数加一，每个贴子作者的贴子数减一。</summary>
    Private Sub TopicDelete(ByVal db As Data.SqlDatabase, ByVal TopicID As Integer, ByVal Author As String, ByVal IsDigest As Integer)
        db("@TopicID", SqlDbType.Int) = TopicID
        ' Rows are grouped by poster, so there is one update per user. The count includes the
        ' first post as well as replies.
        Dim Posters As DataRow() = db.GetDataRow("Select UserName, Count(*) From BBSReply Where TopicID=@TopicID Group By UserName")
        Dim i As Integer
        For i = 0 To Posters.Length - 1
            db("@UserName", SqlDbType.NVarChar) = CStr(Posters(i)(0))
            db("@Num", SqlDbType.Int) = CInt(Posters(i)(1))
            ' The PostNum>=@Num guard skips the update when the stored count is too small. A user
            ' with 3 posts in the topic goes from 10 to 7, but with PostNum 2 stays at 2.
            db.ExecuteUpdate("Update UserData Set PostNum=PostNum-@Num Where UserName=@UserName And PostNum>=@Num")
        Next
        db("@UserName", SqlDbType.NVarChar) = Author
        db.ExecuteUpdate("Update UserData Set DeletedNum=DeletedNum+1 Where UserName=@UserName")
        db("@UserName", SqlDbType.NVarChar) = Author
        db.ExecuteUpdate("Update UserData Set TopicNum=TopicNum-1 Where UserName=@UserName And TopicNum>0")
        If IsDigest = 1 Then
            db("@UserName", SqlDbType.NVarChar) = Author
            db.ExecuteUpdate("Update UserData Set DigestNum=DigestNum-1 Where UserName=@UserName And DigestNum>0")
        End If
        ' Child rows in BBSReply, the vote tables and FavList are deleted first, and the topic row
        ' last.
        Dim Tables() As String = New String() {"BBSReply", "BBSVote", "BBSVoteUser", "FavList"}
        For i = 0 To Tables.Length - 1
            db("@TopicID", SqlDbType.Int) = TopicID
            db.ExecuteUpdate("Delete From " & Tables(i) & " Where TopicID=@TopicID")
        Next
        db("@TopicID", SqlDbType.Int) = TopicID
        db.ExecuteUpdate("Delete From BBSTopic Where ID=@TopicID")
    End Sub

    ''' <summary>按贴子数把会员升到他所在用户组中贴子数够得上的最高等级。</summary>
    Private Sub TopicUserGrade(ByVal db As Data.SqlDatabase, ByVal UserID As Integer)
        db("@UserID", SqlDbType.Int) = UserID
        Dim User As DataRow() = db.GetDataRow("Select ClassID, GradeID, PostNum From UserData Where UserID=@UserID")
        If User.Length = 0 Then Exit Sub
        db("@ClassID", SqlDbType.Int) = CInt(User(0)(0))
        db("@PostNum", SqlDbType.Int) = CInt(User(0)(2))
        ' The grade is the one in the user's ClassID with the highest MinPosts not above PostNum.
        ' With grades at 0, 100 and 500 posts and PostNum 120, the 100-post grade is chosen, and
        ' the higher GradeID wins a tie.
        Dim GradeID As Integer = IntOf(db.ExecuteScalar("Select Top 1 GradeID From UserGrade Where ClassID=@ClassID And MinPosts<=@PostNum Order By MinPosts Desc, GradeID Desc"))
        ' GradeID>0 requires that some grade qualified. The update runs whenever the result
        ' differs from the stored grade, in either direction.
        If GradeID > 0 And GradeID <> CInt(User(0)(1)) Then
            db("@UserID", SqlDbType.Int) = UserID
            db("@GradeID", SqlDbType.Int) = GradeID
            db.ExecuteUpdate("Update UserData Set GradeID=@GradeID Where UserID=@UserID")
        End If
    End Sub

    ''' <summary>
    ''' 清掉版块的贴子列表缓存（主题数、精华数、置顶主题）。AllBoards 为 True 时所有版块的置顶主题缓存都清
    ''' （总固顶主题在每个版块里都列出）。
    ''' </summary>
    Private Sub DropTopicCache(ByVal BoardID As Integer, ByVal AllBoards As Boolean)
        ' Every call drops the board's list, digest and pinned-topic caches, whatever AllBoards
        ' is.
        Cache.DelCache("BBSList_" & BoardID)
        Cache.DelCache("BBSList_Digest_" & BoardID)
        Cache.DelCache("TopTopic_" & BoardID)
        If AllBoards Then
            Dim db As New Data.SqlDatabase
            ' All boards are read so each board's TopTopic_ key can be dropped, because a
            ' global-top topic is listed in every board.
            Dim Boards As DataRow() = db.GetDataRow("Select BoardID From Board")
            db.Dispose()
            Dim i As Integer
            For i = 0 To Boards.Length - 1
                Cache.DelCache("TopTopic_" & Boards(i)(0))
            Next
        End If
    End Sub
#End Region

End Class
End Namespace
