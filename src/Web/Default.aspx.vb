' Builds the forum statistics page. Page_Load assembles the header, the statistics body and the
' footer into HTML. StyleData scans the cached board rows to count boards and find the one with
' the most topics. It then loads a cached summary row and fills the statistics template, with
' repeated sections produced by ListReply, ListAdmin and ListManage. Every helper uses the one
' shared BBS.Cache object by setting Cache.Name just before reading IsEmpty or Value, so each
' lookup must set its name first.
Imports ObvoTor.Forum.Components
Namespace Web
Public Class BBSCount
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared by every method on the page for cache, template and count access; disposed only after
    ''' all output is built.
    ''' </summary>
    Private BBS As New Publics
    Public HTML As String

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        ' CODEGEN: This call is required by the ASP.NET Web Form Designer.
        '
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    '
    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    '
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        BBS.BoardID = 0    '设置版面ID
        BBS.Stats = "论坛统计"
        BBS.Nav()           '开始处理导航
        ' Order matters: Nav runs before Head, and the body sits between Head and Footer.
        HTML = BBS.Head()  '处理页面上部模板
        HTML &= StyleData()   '处理风格模板
        HTML += BBS.Footer() '处理页面下部模板
        BBS.Dispose()
    End Sub

    ''' <summary>
    ''' No return type is declared, so the template string comes back as Object.
    ''' </summary>
    Private Function StyleData()
        Dim ManagerCount, PosterCount, HotTopic, HotBoard, ViewTopicID, ViewBoard, BoardTopics, BoardReplies As Integer
        Dim ReplyTopic, ViewTopic As String
        Dim str As String
        Dim DR As DataRow()
        Dim Dr1 As DataRow()
        Dim i, j As Integer
        Dim MostTopics As Integer = 0
        Dim BoardCount As Integer = 0
        Dim BusiestBoardName As String = ""
        Dim BusiestBoardID As Integer = 0
        ' Each big-board row's column 0 keys its small-board cache entry, "SmallBoard_" plus that
        ' id. When that entry is empty, it is reloaded through ReloadSmallBoard before being read.
        BBS.Cache.Name = "BigBoard"
        DR = BBS.Cache.Value

        If DR.Length > 0 Then
            For i = 0 To DR.Length - 1
                BBS.Cache.Name = "SmallBoard_" & DR(i).Item(0)
                If BBS.Cache.IsEmpty Then
                    BBS.ReloadSmallBoard(DR(i).Item(0))
                End If
                Dr1 = BBS.Cache.Value
                For j = 0 To Dr1.Length - 1
                    ' BoardCount counts every small board under every big board and is shown as the board
                    ' total.
                    BoardCount = BoardCount + 1
                    ' The busiest board is the one with the most topics in column 7; the strict
                    ' comparison keeps the first board on ties and never picks a board with 0
                    ' topics, leaving BusiestBoardID at 0 and BusiestBoardName empty.
                    If MostTopics < Dr1(j).Item(7) Then
                        MostTopics = Dr1(j).Item(7)
                        BusiestBoardID = Dr1(j).Item(1)
                        BusiestBoardName = Dr1(j).Item(2)
                        BoardTopics = Dr1(j).Item(7)
                        BoardReplies = Dr1(j).Item(8)
                    End If
                Next

            Next
        End If

        ' The summary is cached under "BBSCount" with a reload time of 30. Only row 0 is read:
        ' column 0 is the manager count, 1 the poster count, 2 and 3 the hot topic and board ids,
        ' 4 the most-replied title, and 5 to 7 the most-viewed topic id, board id and title.
        BBS.Cache.Reloadtime = 30
        BBS.Cache.Name = "BBSCount"
        If BBS.Cache.IsEmpty Then
            DR = BBS.BBSCount()
            BBS.Cache.Value = DR
        Else
            DR = BBS.Cache.Value
        End If

        ManagerCount = DR(0).Item(0)
        PosterCount = DR(0).Item(1)
        HotTopic = DR(0).Item(2)
        HotBoard = DR(0).Item(3)
        ReplyTopic = DR(0).Item(4)
        ViewTopicID = DR(0).Item(5)
        ViewBoard = DR(0).Item(6)
        ViewTopic = DR(0).Item(7)

        BBS.Template.PageName = "BBSCount"
        str = BBS.Template.ReadTemplate("论坛统计")
        str = Replace(str, "{论坛名称}", BBS.BBSName)
        str = Replace(str, "{页面名称}", BBS.Stats)
        str = Replace(str, "{会员总数}", BBS.UserCount)
        str = Replace(str, "{新会员}", BBS.NewUser)
        str = Replace(str, "{管理成员}", ManagerCount)
        str = Replace(str, "{发帖会员}", PosterCount)
        ' Members who have not posted are the total minus posters; 25 posters among 200 users
        ' gives 175 and 12.50 percent.
        str = Replace(str, "{未发帖会员}", BBS.UserCount - PosterCount)
        str = Replace(str, "{发帖会员占总数}", FormatNumber(PosterCount / BBS.UserCount * 100, 2))
        str = Replace(str, "{平均每人发帖数}", FormatNumber(BBS.AllReplyCount / BBS.UserCount, 2))
        str = Replace(str, "{论坛数}", BoardCount)
        str = Replace(str, "{主题总数}", BBS.AllTopicCount)
        str = Replace(str, "{贴子总数}", BBS.AllReplyCount)
        ' Math.Max keeps the divisor at least 1: 0 topics and 50 replies gives 50.00.
        str = Replace(str, "{平均回复次数}", FormatNumber(BBS.AllReplyCount / Math.Max(1, BBS.AllTopicCount), 2))
        ' Names and titles are HTML-encoded, while numeric ids and counts are inserted unchanged.
        str = Replace(str, "{版块名称}", Server.HtmlEncode(BusiestBoardName))
        str = Replace(str, "{版块ID}", BusiestBoardID)
        str = Replace(str, "{主题数}", BoardTopics)
        str = Replace(str, "{贴子数}", BoardReplies)
        str = Replace(str, "{HOT版块ID}", HotBoard)
        str = Replace(str, "{HOT贴子ID}", HotTopic)
        str = Replace(str, "{回复最多的主题}", Server.HtmlEncode(ReplyTopic))
        str = Replace(str, "{VIEW版块ID}", ViewBoard)
        str = Replace(str, "{VIEW贴子ID}", ViewTopicID)
        str = Replace(str, "{人气最强的主题}", Server.HtmlEncode(ViewTopic))
        str = Replace(str, "{循环发贴情况}", ListReply())
        str = Replace(str, "{循环管理员}", ListAdmin())
        str = Replace(str, "{循环版主}", ListManage())

        Return str
    End Function

    ''' <summary>
    ''' Fills the administrator row template once per cached row: column 1 is the name, 2 the last
    ''' login, 3 the points and 4 the posts. Output accumulates in the implicit ListAdmin return
    ''' variable, so with no rows it returns Nothing.
    ''' </summary>
    Private Function ListAdmin() As String
        Dim TempStr, str As String
        Dim Dr As DataRow()
        Dim I As Integer

        str = BBS.Template.ReadTemplate("循环管理员")
        BBS.Cache.Name = "ListAdmin"
        If BBS.Cache.IsEmpty Then
            Dr = BBS.BBSCountListAdmin()
            BBS.Cache.Value = Dr
        Else
            Dr = BBS.Cache.Value
        End If

        If Dr.Length > 0 Then
            For I = 0 To Dr.Length - 1
                TempStr = Replace(str, "{用户名}", Server.HtmlEncode(Convert.ToString(Dr(I).Item(1))))
                TempStr = Replace(TempStr, "{上次登录时间}", Dr(I).Item(2))
                ' DateDiff with "d" counts calendar-day boundaries between the last login and now.
                TempStr = Replace(TempStr, "{离开天数}", DateDiff("d", Dr(I).Item(2), DateTime.Now))
                TempStr = Replace(TempStr, "{积分}", Dr(I).Item(3))
                TempStr = Replace(TempStr, "{贴子}", Dr(I).Item(4))
                ListAdmin += TempStr
            Next
        End If
    End Function

    ''' <summary>
    ''' Same row filling as ListAdmin, using the moderator template and the "ListManage" cache
    ''' entry.
    ''' </summary>
    Private Function ListManage() As String
        Dim TempStr, str As String, I As Integer, Dr As DataRow()

        str = BBS.Template.ReadTemplate("循环版主")
        BBS.Cache.Name = "ListManage"
        If BBS.Cache.IsEmpty Then
            Dr = BBS.BBSCountListManage()
            BBS.Cache.Value = Dr
        Else
            Dr = BBS.Cache.Value
        End If

        If Dr.Length > 0 Then
            For I = 0 To Dr.Length - 1
                TempStr = Replace(str, "{用户名}", Server.HtmlEncode(Convert.ToString(Dr(I).Item(1))))
                TempStr = Replace(TempStr, "{上次登录时间}", Dr(I).Item(2))
                TempStr = Replace(TempStr, "{离开天数}", DateDiff("d", Dr(I).Item(2), DateTime.Now))
                TempStr = Replace(TempStr, "{积分}", Dr(I).Item(3))
                TempStr = Replace(TempStr, "{贴子}", Dr(I).Item(4))
                ListManage += TempStr
            Next
        End If

    End Function

    ''' <summary>
    ''' Renders ten rows, from today back nine days, each with a bar scaled against the busiest day.
    ''' </summary>
    Private Function ListReply() As String

        Dim i As Integer
        Dim temp As String, reader As SqlClient.SqlDataReader, RowDate As DateTime
        Dim RowTemplate As String = BBS.Template.ReadTemplate("循环发贴情况")
        ' Declaring an upper bound of 9 gives ten slots, where index i is the count for i days
        ' ago.
        Dim ReplyCount(9) As Integer
        Dim m As Integer = 1

        BBS.Cache.Name = "ListReply"
        BBS.Cache.Reloadtime = 500
        If BBS.Cache.IsEmpty Then
            ' The reader carries one result set per day from 1 to 9. Sets that are missing or
            ' empty leave that day at 0. The reader is closed before the array is cached, so only
            ' plain integers are stored.
            reader = BBS.BBSCountListReply()
            If reader.Read Then ReplyCount(1) = reader.Item(0)
            For i = 2 To 9
                If reader.NextResult Then
                    If reader.Read Then ReplyCount(i) = reader.Item(0)
                End If
            Next
            reader.Close()
            reader = Nothing
            BBS.Cache.Value = ReplyCount
        Else
            ReplyCount = BBS.Cache.Value
        End If

        ' Today's count is set after the cache read, so it takes its value from TodayReCount
        ' rather than the cached array.
        ReplyCount(0) = BBS.TodayReCount

        ' m starts at 1 and ends as the largest count, so the ratio below never divides by zero.
        For i = 0 To 9
            If ReplyCount(i) > m Then m = ReplyCount(i)
        Next

        For i = 0 To 9
            RowDate = System.DateTime.Now.AddDays(-i)
            ' Labels read month, 月, day, 日 and the weekday name; Weekday and WeekdayName both
            ' count from Sunday, so the names match.
            temp = Replace(RowTemplate, "{日期}", Month(RowDate) & "月" & Day(RowDate) & "日&nbsp;[" & WeekdayName(Weekday(RowDate), False, FirstDayOfWeek.Sunday) & "]")
            ' Bar length is the ratio to the busiest day, rounded to two decimals, times 430. For
            ' example, 30 of a maximum of 120 gives 0.25 × 430 = 107.5.
            temp = Replace(temp, "{图长}", CDbl(FormatNumber(ReplyCount(i) / m, 2)) * 430)
            temp = Replace(temp, "{编号}", i)
            temp = Replace(temp, "{发贴数}", ReplyCount(i))
            ListReply += temp
        Next

    End Function

End Class
End Namespace
