Imports System.Data
Imports System.Data.SqlClient

Namespace Components

''' <summary>
''' 前台页面（首页、论坛统计、用户信息、会员列表、控制面板、忘记密码、修改资料、在线用户）用到的数据。
''' </summary>
Partial Public Class Publics

#Region "友情链接"
    ''' <summary>
    ''' 友情链接：0 名称，1 地址，2 Logo，3 说明，按 ID 排序。LinkType 为 1 时只取有 Logo 的链接。
    ''' </summary>
    Public Function Link(ByVal LinkType As Integer) As DataRow()
        ' Link picks one of two fixed queries. Any LinkType other than 1 returns every link, with
        ' or without a logo, in the same four-column shape, so callers can read the columns the
        ' same way either way.
        Dim db As New Data.SqlDatabase
        Dim Rows As DataRow()
        If LinkType = 1 Then
            Rows = db.GetDataRow("Select LinkName, LinkURL, Logo, Introduce From [Link] Where Logo<>'' Order By ID")
        Else
            Rows = db.GetDataRow("Select LinkName, LinkURL, Logo, Introduce From [Link] Order By ID")
        End If
        ' The database object is released before returning, and the returned DataRow array is
        ' still used after Dispose, here and in every other method of this class that returns
        ' rows.
        db.Dispose()
        Return Rows
    End Function
#End Region

#Region "论坛统计"
    ''' <summary>
    ''' 一行：0 管理成员数（管理员、超级版主、版主），1 发过贴的会员数，2 回复最多的主题ID，3 它的版块ID，
    ''' 4 它的标题，5 查看最多的主题ID，6 它的版块ID，7 它的标题。没有贴子时ID为 0、标题为 ""。
    ''' </summary>
    Public Function BBSCount() As DataRow()
        Dim db As New Data.SqlDatabase
        ' All eight values come from scalar subqueries in one Select, so the result is always a
        ' single row. Ties on ReplyNum or Hits go to the higher ID, so among topics with equal
        ' counts the newest one is reported. ISNULL turns an empty BBSTopic table into 0 and ""
        ' instead of NULL.
        Dim Rows As DataRow() = db.GetDataRow("Select " & _
            "(Select Count(*) From UserData Where ClassID In (1,2,3)), " & _
            "(Select Count(*) From UserData Where PostNum>0 Or TopicNum>0), " & _
            "ISNULL((Select Top 1 ID From BBSTopic Order By ReplyNum Desc, ID Desc),0), " & _
            "ISNULL((Select Top 1 BoardID From BBSTopic Order By ReplyNum Desc, ID Desc),0), " & _
            "ISNULL((Select Top 1 Title From BBSTopic Order By ReplyNum Desc, ID Desc),''), " & _
            "ISNULL((Select Top 1 ID From BBSTopic Order By Hits Desc, ID Desc),0), " & _
            "ISNULL((Select Top 1 BoardID From BBSTopic Order By Hits Desc, ID Desc),0), " & _
            "ISNULL((Select Top 1 Title From BBSTopic Order By Hits Desc, ID Desc),'')")
        db.Dispose()
        Return Rows
    End Function

    ''' <summary>管理员：0 UserID，1 用户名，2 上次登录时间，3 积分，4 贴子数。</summary>
    Public Function BBSCountListAdmin() As DataRow()
        Dim db As New Data.SqlDatabase
        ' Only ClassID 1 is listed, ordered by UserID so the list order is fixed between requests.
        Dim Rows As DataRow() = db.GetDataRow("Select UserID, UserName, LastLoginTime, Points, PostNum From UserData Where ClassID=1 Order By UserID")
        db.Dispose()
        Return Rows
    End Function

    ''' <summary>超级版主与版主：0 UserID，1 用户名，2 上次登录时间，3 积分，4 贴子数。</summary>
    Public Function BBSCountListManage() As DataRow()
        Dim db As New Data.SqlDatabase
        ' Sorting by ClassID first lists class 2 before class 3, and within each class users are
        ' ordered by UserID.
        Dim Rows As DataRow() = db.GetDataRow("Select UserID, UserName, LastLoginTime, Points, PostNum From UserData Where ClassID In (2,3) Order By ClassID, UserID")
        db.Dispose()
        Return Rows
    End Function

    ''' <summary>
    ''' 九个结果集，依次是 1 到 9 天前每天的发贴数（每个结果集一行一列）。读完后由调用者关闭读取器（连同连接）。
    ''' </summary>
    Public Function BBSCountListReply() As SqlDataReader
        ' The SqlDatabase is created here but not disposed, because the reader returned below
        ' still needs its connection.
        Dim db As New Data.SqlDatabase
        Dim SQL As String = ""
        Dim i As Integer
        For i = 1 To 9
            ' DATEDIFF with D counts calendar-day boundaries, not 24-hour spans. With i=1 a reply
            ' posted at 23:59 yesterday still counts when the page runs at 00:01 today. Only
            ' BBSReply rows are counted, and the nine statements go out as one batch separated by
            ' semicolons, each giving its own result set.
            SQL &= "Select Count(*) From BBSReply Where DATEDIFF(D, PostTime, GETDATE())=" & i & ";"
        Next
        ' The caller receives the open reader and moves through the nine result sets in order,
        ' from 1 day ago to 9 days ago.
        Return db.ExecuteReader(SQL)
    End Function
#End Region

#Region "用户信息"
    ''' <summary>
    ''' 一个用户的资料：0 来自，1 性别，2 生日，3 Email，4 OICQ，5 MSN，6 主页，7 注册时间，8 上次登录时间，
    ''' 9 登录次数，10 贴子数，11 主题数，12 被删贴数，13 精华贴数，14 等级名称，15 积分，16 等级序号，
    ''' 17 金钱，18 头像，19 ICQ。没有这个用户时为空数组。
    ''' </summary>
    Public Function UserInfo(ByVal UserName As String) As DataRow()
        Dim db As New Data.SqlDatabase
        ' The name is passed as a parameter and matched with plain equality in SQL, so a missing
        ' user yields an empty array.
        db("@UserName", SqlDbType.NVarChar) = UserName
        ' The Left Join keeps a user whose GradeID has no UserGrade row, and ISNULL then gives ""
        ' for the grade name (column 14) and 0 for the grade number (column 16).
        Dim Rows As DataRow() = db.GetDataRow("Select U.City, U.Sex, U.Birthday, U.Email, U.OICQ, U.MSN, U.HomePage, " & _
            "U.RegistTime, U.LastLoginTime, U.LoginTimes, U.PostNum, U.TopicNum, U.DeletedNum, U.DigestNum, " & _
            "ISNULL(G.GradeName,''), U.Points, ISNULL(G.GradeNum,0), U.Moneys, U.HeadFile, U.ICQ " & _
            "From UserData U Left Join UserGrade G On U.GradeID=G.GradeID Where U.UserName=@UserName")
        db.Dispose()
        Return Rows
    End Function
#End Region

#Region "修改资料"
    ''' <summary>
    ''' 修改资料页显示的资料：0 OICQ，1 Email，2 ICQ，3 MSN，4 密码问题，5 性别，6 生日，7 签名，8 主页，
    ''' 9 来自，10 头像，11 头像宽度，12 头像高度。
    ''' </summary>
    Public Function UserModify(ByVal UserName As String) As DataRow()
        Dim db As New Data.SqlDatabase
        db("@UserName", SqlDbType.NVarChar) = UserName
        ' The row comes back without the password answer and without the password. Only the
        ' question is returned, for display on the edit page.
        Dim Rows As DataRow() = db.GetDataRow("Select OICQ, Email, ICQ, MSN, Question, Sex, Birthday, Sign, HomePage, City, " & _
            "HeadFile, HeadWidth, HeadHeight From UserData Where UserName=@UserName")
        db.Dispose()
        Return Rows
    End Function

    ''' <summary>
    ''' 保存资料。AnswerModify 为 1 时同时改密码答案（Answer 为 MD5），PasswordModify 为 1 时同时改密码（Password 为 MD5）。
    ''' </summary>
    Public Sub UserModify(ByVal UserName As String, ByVal HeadFile As String, ByVal HeadWidth As Integer, ByVal HeadHeight As Integer, _
        ByVal Email As String, ByVal Question As String, ByVal Sex As String, ByVal City As String, ByVal HomePage As String, _
        ByVal OICQ As String, ByVal ICQ As String, ByVal MSN As String, ByVal Sign As String, ByVal Birthday As String, _
        ByVal Answer As String, ByVal Password As String, ByVal AnswerModify As Integer, ByVal PasswordModify As Integer)
        Dim db As New Data.SqlDatabase
        ' The base statement lists the fields that are saved on every call. Answer and Password
        ' are appended below only when their flags are 1, and the Where clause is added last, when
        ' the statement runs.
        Dim SQL As String = "Update UserData Set HeadFile=@HeadFile, HeadWidth=@HeadWidth, HeadHeight=@HeadHeight, Email=@Email, " & _
            "Question=@Question, Sex=@Sex, City=@City, HomePage=@HomePage, OICQ=@OICQ, ICQ=@ICQ, MSN=@MSN, Sign=@Sign, Birthday=@Birthday"
        db("@UserName", SqlDbType.NVarChar) = UserName
        ' TopicUnQuote turns doubled single quotes back into one quote, because the values travel
        ' as parameters. Answer and Password below are stored exactly as passed.
        db("@HeadFile", SqlDbType.NVarChar) = TopicUnQuote(HeadFile)
        db("@HeadWidth", SqlDbType.Int) = HeadWidth
        db("@HeadHeight", SqlDbType.Int) = HeadHeight
        db("@Email", SqlDbType.NVarChar) = TopicUnQuote(Email)
        db("@Question", SqlDbType.NVarChar) = TopicUnQuote(Question)
        db("@Sex", SqlDbType.NVarChar) = TopicUnQuote(Sex)
        db("@City", SqlDbType.NVarChar) = TopicUnQuote(City)
        db("@HomePage", SqlDbType.NVarChar) = TopicUnQuote(HomePage)
        db("@OICQ", SqlDbType.NVarChar) = TopicUnQuote(OICQ)
        db("@ICQ", SqlDbType.NVarChar) = TopicUnQuote(ICQ)
        db("@MSN", SqlDbType.NVarChar) = TopicUnQuote(MSN)
        ' Sign uses NText, unlike the other NVarChar fields.
        db("@Sign", SqlDbType.NText) = TopicUnQuote(Sign)
        db("@Birthday", SqlDbType.NVarChar) = TopicUnQuote(Birthday)
        ' Example: with both flags 1, the statement ends "..., Birthday=@Birthday, Answer=@Answer,
        ' Password=@Password Where UserName=@UserName". With both flags 0, the stored answer and
        ' password are left as they were.
        If AnswerModify = 1 Then
            SQL &= ", Answer=@Answer"
            db("@Answer", SqlDbType.NVarChar) = Answer
        End If
        If PasswordModify = 1 Then
            SQL &= ", Password=@Password"
            db("@Password", SqlDbType.NVarChar) = Password
        End If
        ' The Where clause is appended here, after all optional Set parts, so the clauses stay in
        ' valid SQL order.
        db.ExecuteUpdate(SQL & " Where UserName=@UserName")
        db.Dispose()
    End Sub
#End Region

#Region "忘记密码"
    ''' <summary>0 密码问题，1 密码答案（MD5）。没有这个用户时为空数组。</summary>
    Public Function GetPassData(ByVal UserName As String) As DataRow()
        Dim db As New Data.SqlDatabase
        db("@UserName", SqlDbType.NVarChar) = UserName
        Dim Rows As DataRow() = db.GetDataRow("Select Question, Answer From UserData Where UserName=@UserName")
        db.Dispose()
        Return Rows
    End Function

    ''' <summary>
    ''' 问题与答案（MD5）都对时把密码改为 Password（MD5），返回 0；没有这个用户返回 1；问题或答案不对返回 2。
    ''' </summary>
    Public Function GetPassData(ByVal UserName As String, ByVal Password As String, ByVal Question As String, ByVal Answer As String) As Integer
        ' The one-argument overload is reused to read the stored question and answer.
        Dim Rows As DataRow() = GetPassData(UserName)
        If Rows.Length = 0 Then Return 1
        ' Question and answer are compared as the strings stored in UserData. A mismatch in either
        ' returns 2 before any write, so the password changes only after both checks pass.
        If CStr(Rows(0).Item(0)) <> Question Or CStr(Rows(0).Item(1)) <> Answer Then Return 2
        Dim db As New Data.SqlDatabase
        db("@UserName", SqlDbType.NVarChar) = UserName
        db("@Password", SqlDbType.NVarChar) = Password
        ' The new password is written as passed, with no further transformation here.
        db.ExecuteUpdate("Update UserData Set Password=@Password Where UserName=@UserName")
        db.Dispose()
        Return 0
    End Function
#End Region

#Region "控制面板"
    ''' <summary>
    ''' DataType 0：收到的最近五条短信，0 ID，1 发信人，2 标题，3 时间。
    ''' DataType 1：自己最近发表的十个主题，0 ID，1 版块ID，2 标题，3 回复数，4 最后回复人，5 发表时间。
    ''' </summary>
    Public Function ConfigData(ByVal UserName As String, ByVal DataType As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        Dim Rows As DataRow()
        db("@UserName", SqlDbType.NVarChar) = UserName
        ' Any DataType other than 0 falls through to the topics query.
        If DataType = 0 Then
            ' isDeleted=0 keeps only messages still in the inbox, so trashed or fully deleted
            ' messages never show in the panel.
            Rows = db.GetDataRow("Select Top 5 ID, SendFrom, Title, SendTime From UserMessage Where SendTo=@UserName And isDeleted=0 Order By ID Desc")
        Else
            Rows = db.GetDataRow("Select Top 10 ID, BoardID, Title, ReplyNum, LastReplyUser, PostTime From BBSTopic Where UserName=@UserName Order By ID Desc")
        End If
        db.Dispose()
        Return Rows
    End Function
#End Region

#Region "在线用户"
    ''' <summary>在线人数；BoardID 大于 0 时只数这个版块的。</summary>
    Public Function OnlineDataCount(ByVal BoardID As Integer) As Integer
        ' This delegates to CountOnline, the same call that OnlineCountData uses for the topic
        ' list.
        Return CountOnline(BoardID)
    End Function

    ''' <summary>
    ''' 第 PageIndex 页的在线用户（每页 PageSize 个）：0 UserName，1 Action，2 ShowName，3 BoardID，4 Stats，
    ''' 5 ActionURL，6 UserGroupID，7 UserIP。BoardID 大于 0 时只取这个版块的。
    ''' OrderType 0 按进入论坛的先后，其余按最后活动时间（近的在前）。
    ''' </summary>
    Public Function OnlineData(ByVal BoardID As Integer, ByVal PageIndex As Integer, ByVal PageSize As Integer, ByVal OrderType As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        Dim SQL As String
        ' Page numbers below 1 are treated as page 1. PageSize is used as passed.
        If PageIndex < 1 Then PageIndex = 1
        ' Top covers every row up to the end of the requested page. Page 3 with 20 per page
        ' fetches 60 rows, and PageRows is given those rows together with the page number and
        ' size.
        SQL = "Select Top " & (PageIndex * PageSize) & " UserName, Action, ShowName, BoardID, Stats, ActionURL, UserGroupID, UserIP From SysOnlineUser"
        If BoardID > 0 Then
            SQL &= " Where BoardID=@BoardID"
            db("@BoardID", SqlDbType.Int) = BoardID
        End If
        If OrderType = 0 Then
            SQL &= " Order By ID"
        Else
            ' ID Desc breaks ties between equal LastTime values, so the order and the page
            ' boundaries stay fixed from one request to the next.
            SQL &= " Order By LastTime Desc, ID Desc"
        End If
        Dim Rows As DataRow() = db.GetDataRow(SQL)
        db.Dispose()
        Return PageRows(Rows, PageIndex, PageSize)
    End Function

    ''' <summary>在线人数创新高时记下人数与时间。</summary>
    Public Sub Update_SysConfig_MaxOnlineData(ByVal MaxOnlineNum As Integer)
        Dim db As New Data.SqlDatabase
        db("@MaxOnline", SqlDbType.Int) = MaxOnlineNum
        ' There is no Where clause, so every SysConfig row gets the value and the current time.
        ' The caller decides whether the number is a new high.
        db.ExecuteUpdate("Update SysConfig Set MaxOnline=@MaxOnline, MaxOnlineTime=GETDATE()")
        db.Dispose()
    End Sub
#End Region

#Region "会员列表"
    ''' <summary>会员数；Keyword 不为空时只数用户名中含有它的会员。</summary>
    Public Function UserListCount(ByVal Keyword As String) As Integer
        Dim db As New Data.SqlDatabase
        Dim Num As Object
        If Keyword <> "" Then
            ' The keyword is wrapped in % to match it anywhere in the name, so "ab" matches both
            ' "cab" and "abby". A % or _ typed into Keyword keeps its LIKE meaning.
            db("@Keyword", SqlDbType.NVarChar) = "%" & Keyword & "%"
            Num = db.ExecuteScalar("Select Count(*) From UserData Where UserName Like @Keyword")
        Else
            Num = db.ExecuteScalar("Select Count(*) From UserData")
        End If
        db.Dispose()
        ' ExecuteScalar's result is checked for Nothing and for DBNull, and either one becomes 0
        ' rather than failing in CInt.
        If Num Is Nothing OrElse IsDBNull(Num) Then Return 0
        Return CInt(Num)
    End Function

    ''' <summary>
    ''' 第 PageIndex 页的会员：0 UserID，1 用户名，2 Email，3 性别，4 主页，5 来自，6 注册时间，7 上次登录时间，
    ''' 8 贴子数，9 积分。SortID：0 按注册先后，1 积分，2 用户名，3 性别，4 注册时间（新的在前），5 等级。
    ''' </summary>
    Public Function UserList(ByVal SortID As Integer, ByVal Keyword As String, ByVal PageIndex As Integer, ByVal PageSize As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        Dim SQL As String
        If PageIndex < 1 Then PageIndex = 1
        ' Top covers every row up to the end of the requested page, the same way OnlineData does,
        ' and the keyword filter below is the same one UserListCount applies.
        SQL = "Select Top " & (PageIndex * PageSize) & " UserID, UserName, Email, Sex, HomePage, City, RegistTime, LastLoginTime, PostNum, Points From UserData"
        If Keyword <> "" Then
            SQL &= " Where UserName Like @Keyword"
            db("@Keyword", SqlDbType.NVarChar) = "%" & Keyword & "%"
        End If
        ' Each order ends on UserID, so users with equal sort keys keep a fixed order and do not
        ' move between pages. Any SortID outside 1 to 5, including 0, sorts by UserID alone.
        Select Case SortID
            Case 1
                SQL &= " Order By Points Desc, UserID"
            Case 2
                SQL &= " Order By UserName, UserID"
            Case 3
                SQL &= " Order By Sex, UserID"
            Case 4
                SQL &= " Order By RegistTime Desc, UserID Desc"
            Case 5
                SQL &= " Order By GradeID Desc, UserID"
            Case Else
                SQL &= " Order By UserID"
        End Select
        Dim Rows As DataRow() = db.GetDataRow(SQL)
        db.Dispose()
        Return PageRows(Rows, PageIndex, PageSize)
    End Function
#End Region

End Class
End Namespace
