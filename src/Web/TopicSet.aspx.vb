' Runs a two-step moderation page for forum posts. A first request with an action such as Top or
' DelTopic renders a form, which shows either the suggested money, charm and points changes or,
' for a move, a board picker. The form then submits the matching Save-prefixed action, which
' performs the change. Page_Load wraps IsPost's result between the forum header and footer, and
' IsPost checks rights before dispatching to SetPost or SavePost. On save, page fields carry
' state: GetTitleAndUserName fills Title, UserName and ParentID, UpdateUser builds InContent, and
' InsertLog records it.
Namespace Web
Public Class TopicSet
    Inherits System.Web.UI.Page

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' One forum helper per request supplies settings, caches, templates, data calls and GoToErr;
    ''' Page_Load disposes it only after the footer is built.
    ''' </summary>
    Private BBS As New Forum.Components.Publics '默认实例    
    ''' <summary>
    ''' TID and ReplyID come from the query in IsPost. These Moneys, Charm and Points fields hold
    ''' the posted values read by UpdateUser, not SetPost's defaults, whose locals of the same names
    ''' shadow them.
    ''' </summary>
    Private TID As Integer, ReplyID As Integer, Moneys As Integer, Charm As Integer, Points As Integer
    Private ToBoardID As Integer, Content As String, Checkbox As String, Action As String, Title As String, ReasonTitle As String
    ''' <summary>
    ''' Title, UserName and ParentID are filled by GetTitleAndUserName and must be set before
    ''' UpdateUser, InsertLog and the SmallBoard cache clear in SavePost use them.
    ''' </summary>
    Private UserName As String, Msg As String, InContent As String, UserMsg As String, ParentID As Integer
    Public HTML As String

    <DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 该调用是 ASP.NET Web 窗体设计器所必需的。
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Action is set before Nav and Head so the navigation and heading can use it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        BBS.Action = "贴子操作"
        BBS.Nav()
        HTML = BBS.Head()
        HTML &= IsPost()
        HTML &= BBS.Footer()
        BBS.Dispose()
    End Sub

    '设置选定贴
    Private Function IsPost() As String
        ' Each failed check passes a numbered error to GoToErr: bad post, no board, no logged-in
        ' user, or a user who is neither admin nor manager of the board.
        If Not BBS.ChkPost Then BBS.GoToErr(4)
        If BBS.BoardID = 0 Then BBS.GoToErr(1)
        If BBS.FoundUser = False Then BBS.GoToErr(9)
        Dim IsAdmin As Boolean = False
        If BBS.IsAdmin Or BBS.FoundManage Then IsAdmin = True
        If IsAdmin = False Then BBS.GoToErr(27)
        If Model.Text.IsNumeric(Request("ID")) = False Then BBS.GoToErr(1)
        TID = CLng(Request("ID"))
        ReplyID = 0
        ' ReplyID stays 0 when absent or non-numeric.
        If Model.Text.IsNumeric(Request("ReplyID")) Then ReplyID = CLng(Request("ReplyID"))
        Action = Request.QueryString("Action")
        ' Action is read only from the query string. An action in neither list matches no case, so
        ' IsPost returns Nothing and adds nothing between header and footer.
        Select Case Action
            Case "Top", "UnTop", "Lock", "UnLock", "AllTop", "UnAllTop", "Digest", "UnDigest", "DelTopic", "DelArticle", "MoveTopic" : IsPost = SetPost()
            Case "SaveTop", "SaveUnTop", "SaveLock", "SaveUnLock", "SaveAllTop", "SaveUnAllTop", "SaveDigest", "SaveUnDigest", "SaveDelTopic", "SaveDelArticle", "SaveMoveTopic" : IsPost = SavePost()
        End Select
    End Function

    '-------------------------------------------------------------------------------------------------
    Private Function SetPost() As String
        Dim PostAct As String, LoopBoard As String, BoardList As String
        ' The defaults 25/15/20 only prefill the form; the applied values are posted back and read
        ' in UpdateUser. Top, UnLock, AllTop and Digest keep them, the Un- cases zero them, and
        ' Lock and the deletes negate them. MoveTopic sets TypeOne to 1 to pick the move template.
        Dim Moneys As Integer = 25, Charm As Integer = 15, Points As Integer = 20, Temp As String
        Dim TypeOne As Integer = 0, LoopTmp As String, BoardRow() As System.Data.DataRow, Rows() As System.Data.DataRow
        Dim j As Integer, i As Integer, Template As String, TempLate2 As String

        BBS.Template.PageName = "TopicSet"
        Template = BBS.Template.ReadTemplate("贴子操作")
        Select Case Action
            Case "Top" : PostAct = "SaveTop" : Msg = "固顶贴子"
            Case "UnTop" : Moneys = 0 : Charm = 0 : Points = 0 : PostAct = "SaveUnTop" : Msg = "取消固顶"
            Case "Lock" : Moneys = -25 : Charm = -15 : Points = -20 : PostAct = "SaveLock" : Msg = "锁定贴子"
            Case "UnLock" : Msg = "解除锁定" : PostAct = "SaveUnLock"
            Case "AllTop" : Msg = "总固顶主题" : PostAct = "SaveAllTop"
            Case "UnAllTop" : Msg = "解除总固顶" : PostAct = "SaveUnAllTop" : Moneys = 0 : Charm = 0 : Points = 0
            Case "Digest" : PostAct = "SaveDigest" : Msg = "设为精华"
            Case "UnDigest" : PostAct = "SaveUnDigest" : Msg = "取消精华" : Moneys = 0 : Charm = 0 : Points = 0
            Case "DelTopic" : PostAct = "SaveDelTopic" : Msg = "删除主题" : Moneys = -25 : Charm = -15 : Points = -20
            Case "DelArticle" : PostAct = "SaveDelArticle" : Msg = "删除贴子" : Moneys = -25 : Charm = -15 : Points = -20
            Case "MoveTopic" : PostAct = "SaveMoveTopic" : TypeOne = 1
        End Select
        If TypeOne = 0 Then
            LoopTmp = BBS.Template.ReadTemplate("固精删贴")
            ' For example, DelArticle on board 3, topic 120, reply 7 gives a form that submits
            ' SaveDelArticle with those IDs and -25, -15, -20.
            LoopTmp = Replace(LoopTmp, "{提交动作}", PostAct) : LoopTmp = Replace(LoopTmp, "{操作内容}", Msg)
            LoopTmp = Replace(LoopTmp, "{版块ID}", BBS.BoardID) : LoopTmp = Replace(LoopTmp, "{贴子ID}", TID)
            LoopTmp = Replace(LoopTmp, "{回复ID}", ReplyID)
            LoopTmp = Replace(LoopTmp, "{金钱}", Moneys) : LoopTmp = Replace(LoopTmp, "{魅力}", Charm)
            LoopTmp = Replace(LoopTmp, "{积分}", Points)
        Else
            LoopTmp = BBS.Template.ReadTemplate("移动贴子")
            LoopTmp = Replace(LoopTmp, "{提交动作}", PostAct) : LoopTmp = Replace(LoopTmp, "{版块ID}", BBS.BoardID)
            LoopTmp = Replace(LoopTmp, "{贴子ID}", TID)
            TempLate2 = BBS.Template.ReadTemplate("循环版块")
            ' Parents come from the cached BigBoard rows (column 0 ID, column 1 name). Each
            ' parent's children come from its SmallBoard_ cache, which is reloaded when empty
            ' (column 1 ID, column 2 name).
            BBS.Cache.Name = "BigBoard"
            BoardRow = BBS.Cache.Value
            If BoardRow.Length > 0 Then
                For i = 0 To BoardRow.Length - 1
                    BBS.Cache.Name = "SmallBoard_" & BoardRow(i)(0)
                    If BBS.Cache.IsEmpty Then BBS.ReloadSmallBoard(BoardRow(i)(0))
                    Temp = ""
                    Rows = BBS.Cache.Value
                    For j = 0 To Rows.Length - 1
                        LoopBoard = Replace(TempLate2, "{版块名称}", "&nbsp;&nbsp;├" & Rows(j)(2)) : LoopBoard = Replace(LoopBoard, "{版块ID}", Rows(j)(1))
                        Temp &= LoopBoard
                    Next
                    ' The parent line is built after its children but placed before them. It
                    ' carries ID 0, so choosing a parent instead of a child board makes MoveTopic
                    ' raise error 66.
                    LoopBoard = Replace(TempLate2, "{版块名称}", "╋" & BoardRow(i)(1)) : LoopBoard = Replace(LoopBoard, "{版块ID}", "0")
                    BoardList = BoardList & LoopBoard & Temp
                Next
            End If
            LoopTmp = Replace(LoopTmp, "{循环版块}", BoardList)
        End If
        Template = Replace(Template, "{论坛名称}", BBS.BBSName)
        Template = Replace(Template, "{版块ID}", BBS.BoardID)
        Template = Replace(Template, "{页面名称}", BBS.Stats)
        Template = Replace(Template, "{动作名称}", BBS.Action)
        Template = Replace(Template, "{贴子操作内容}", LoopTmp)
        SetPost = Template
    End Function
    '-------------------------------------------------------------------------------------------------

    '设置贴子
    Private Function SavePost() As String
        ' The local Content shadows the reason field, which is why the reason is read as
        ' Me.Content below. TurnToBoard marks a move so the result links point to the new board.
        Dim Template As String, Content As String, TurnTrue As Integer = 1, TurnToBoard As Integer = 0
        Select Case Action
            ' Each toggle changes the post's state first. Make then reads the title and author,
            ' applies the posted score changes and writes the log.
            Case "SaveTop" : Msg = "固顶贴子" : Top(1) : Make(1)
            Case "SaveUnTop" : Msg = "取消固顶" : Top(0) : Make(1)
            Case "SaveLock" : Msg = "锁定贴子" : Lock(1) : Make(1)
            Case "SaveUnLock" : Msg = "解除锁定" : Lock(0) : Make(1)
            Case "SaveAllTop" : Msg = "总固顶主题" : AllTop(1) : Make(1)
            Case "SaveUnAllTop" : Msg = "解除总固顶" : AllTop(0) : Make(1)
            Case "SaveDigest" : Msg = "设为精华" : Digest(1) : Make(1)
            Case "SaveUnDigest" : Msg = "取消精华" : Digest(0) : Make(1)
            ' The delete right is checked first; Make then runs before the delete so the title and
            ' poster are read while the record still exists. TurnTrue = 0 skips SetTitleImg for a removed post.
            Case "SaveDelTopic" : Msg = "删除主题"
                If CInt(BBS.ClassSetting(14)) <> 1 Then BBS.GoToErr(27)
                Make(1) : DelTopic() : TurnTrue = 0
            Case "SaveDelArticle" : Msg = "删除贴子"
                If CInt(BBS.ClassSetting(14)) <> 1 Then BBS.GoToErr(27)
                Make(1) : DelArticle() : TurnTrue = 0
            ' A move bypasses Make, so no scores change and the reason reads "无". The log is
            ' written with the original BoardID, because BoardID switches to ToBoardID only
            ' further down.
            Case "SaveMoveTopic" : Msg = "转移贴子" : TurnTrue = 0 : GetTitleAndUserName(1) : MoveTopic() : InContent = Msg & "《" & Title & "》" : UserMsg = "没有对用户进行分值操作" : Me.Content = "无" : InsertLog(InContent) : TurnToBoard = 1
        End Select
        If TurnTrue = 1 Then SetTitleImg()
        ' ParentID comes from GetTitleAndUserName, so this clears the cached child-board list of
        ' the post's group; a move also clears the list for the ID its call returned.
        BBS.Cache.DelCache("SmallBoard_" & ParentID)
        BBS.Template.PageName = "TopicSet" : Content = BBS.Template.ReadTemplate("提示信息")
        ' Title and reason are HTML-encoded as they enter the page; UserMsg is built only from
        ' numbers and fixed text.
        Content = Replace(Content, "{操作信息}", Msg) : Content = Replace(Content, "{贴子标题}", Server.HtmlEncode(Title))
        Content = Replace(Content, "{原因}", Server.HtmlEncode(ReasonTitle & Me.Content)) : Content = Replace(Content, "{用户操作}", UserMsg)
        If TurnToBoard = 1 Then BBS.BoardID = ToBoardID
        Content = Replace(Content, "{版块ID}", BBS.BoardID) : Content = Replace(Content, "{贴子ID}", TID)
        BBS.Template.PageName = "Main" : Template = BBS.Template.ReadTemplate("提示信息")
        Template = Replace(Template, "{论坛名称}", BBS.BBSName) : Template = Replace(Template, "{页面名称}", BBS.Stats)
        Template = Replace(Template, "{提示内容}", Content)
        SavePost = Template
    End Function

    '保存操作+记录操作员
    Private Sub Make(ByVal IsTrue As Integer)
        ' The order matters: UpdateUser needs Title and UserName from the lookup, and InsertLog
        ' writes the InContent that UpdateUser has just built.
        GetTitleAndUserName(IsTrue)
        UpdateUser(UserName)
        InsertLog(InContent)
    End Sub

    '读取标题&操作用户&版块ID
    Private Sub GetTitleAndUserName(ByVal IsTopic As Integer)
        Dim TitleAndName() As System.Data.DataRow = BBS.TopicSet_GetTitleAndUserName(BBS.BoardID, TID, ReplyID, IsTopic)
        ' Column 0 of the first row is a status flag; columns 1 to 3 give title, poster and parent
        ' board ID.
        If TitleAndName(0)(0) = 1 Then BBS.GoToErr(5) '查找不到帖子
        Title = TitleAndName(0)(1)
        UserName = TitleAndName(0)(2)
        ParentID = TitleAndName(0)(3)
    End Sub

    '固定贴子
    Private Sub Top(ByVal IsTop As Integer)
        ' Pinning needs ClassSetting(16) equal to 1. A return of 2 gives error 65 in both
        ' directions; 1 when pinning, or 0 when unpinning, gives 63. The board's TopTopic_ cache
        ' is then cleared.
        If CInt(BBS.ClassSetting(16)) <> 1 Then BBS.GoToErr(27)
        Dim IsTopReturn As Integer = BBS.TopicSet_Top(BBS.BoardID, TID, IsTop)
        If IsTopReturn = 2 Then BBS.GoToErr(65)
        If IsTop = 1 Then
            If IsTopReturn = 1 Then BBS.GoToErr(63)
        Else
            If IsTopReturn = 0 Then BBS.GoToErr(63)
        End If
        BBS.Cache.DelCache("TopTopic_" & BBS.BoardID)
    End Sub

    '锁定帖子
    Private Sub Lock(ByVal IsLock As Integer)
        If CInt(BBS.ClassSetting(20)) <> 1 Then BBS.GoToErr(27)
        Dim IsLockReturn As Integer = BBS.TopicSet_Lock(BBS.BoardID, TID, IsLock)
        ' Error 63 follows only a return of 1, whether locking or unlocking.
        If IsLockReturn = 1 Then BBS.GoToErr(63)
    End Sub

    '设置标题图片
    Private Sub SetTitleImg()
        BBS.TopicSet_SetTitleImg(BBS.BoardID, TID)
    End Sub

    '总固定帖子
    Private Sub AllTop(ByVal IsAllTop As Integer)
        ' Same pattern as Top with ClassSetting(17), except that 1 gives error 64 and, when
        ' setting, 2 gives 63.
        If CInt(BBS.ClassSetting(17)) <> 1 Then BBS.GoToErr(27)
        Dim IsAllTopReturn As Integer = BBS.TopicSet_AllTop(BBS.BoardID, TID, IsAllTop)
        If IsAllTopReturn = 1 Then BBS.GoToErr(64)
        If IsAllTop = 1 Then
            If IsAllTopReturn = 2 Then BBS.GoToErr(63)
        Else
            If IsAllTopReturn = 0 Then BBS.GoToErr(63)
        End If
        BBS.Cache.DelCache("TopTopic_" & BBS.BoardID)
    End Sub

    '精华帖子
    Private Sub Digest(ByVal IsDigest As Integer)
        ' A return of 1 when setting, or 0 when clearing, gives error 63; no cache is cleared.
        If CInt(BBS.ClassSetting(19)) <> 1 Then BBS.GoToErr(27)
        Dim DigestReturn As Integer = BBS.TopicSet_Digest(BBS.BoardID, TID, IsDigest)
        If IsDigest = 1 Then
            If DigestReturn = 1 Then BBS.GoToErr(63)
        Else
            If DigestReturn = 0 Then BBS.GoToErr(63)
        End If
    End Sub

    '删除主题
    Private Sub DelTopic()
        ' The delete right is checked here too; UserName comes from Make's lookup, and the
        ' SysConfig cache is cleared afterwards.
        If CInt(BBS.ClassSetting(14)) <> 1 Then BBS.GoToErr(27)
        BBS.TopicSet_DelTopic(BBS.BoardID, TID, UserName)
        BBS.Cache.DelCache("SysConfig")
    End Sub

    '删除帖子
    Private Sub DelArticle()
        If CInt(BBS.ClassSetting(14)) <> 1 Then BBS.GoToErr(27)
        ' Same as DelTopic, but also passes ReplyID.
        BBS.TopicSet_DelArticle(BBS.BoardID, TID, ReplyID, UserName)
        BBS.Cache.DelCache("SysConfig")
    End Sub

    '更新积分 & 发送信件
    Private Sub UpdateUser(ByVal UserName As String)
        UserMsg = "没有对用户进行分值操作"
        Me.Moneys = CInt(Request.Form("Moneys")) : Me.Charm = CInt(Request.Form("Charm"))
        ' The posted Remark field supplies Points.
        Me.Points = CInt(Request.Form("Remark")) : Content = Request.Form("Content") : ReasonTitle = Request.Form("Title")
        Checkbox = Request.Form("checkbox")
        ' Either reason part may be empty, but not both.
        If ReasonTitle = "" And Content = "" Then BBS.GoToErr(62)
        ' The log text is plain: Admin_SystemLog encodes it when it shows it.
        InContent = Msg & "《" & Title & "》 原因：" & ReasonTitle & Content & "，用户操作："
        ' Any nonempty checkbox value skips the score change and keeps the default UserMsg.
        ' Otherwise -25, -20, -15 gives "金钱-25，积分-20，魅力-15", which is appended to the log text.
        If Checkbox = "" Then
            UserMsg = "金钱" & Moneys & "，积分" & Points & "，魅力" & Charm
            BBS.TopicSet_UpdateUser(UserName, Moneys, Points, Charm)
        End If
        InContent &= UserMsg
    End Sub

    '记录操作日志
    Private Sub InsertLog(ByVal Content As String)
        ' Each log entry records the acting member, their IP and the current BoardID.
        BBS.TopicSet_InsertLog(Content, BBS.BoardID, BBS.MemberName, BBS.UserIP)
    End Sub

    '移动贴子
    Private Sub MoveTopic()
        ToBoardID = CInt(Request.Form("ToBoardID"))
        ' Moving to the same board gives error 58 and a zero target gives 66, both before the move
        ' right ClassSetting(15) is checked. The local ParentID shadows the field.
        If ToBoardID = BBS.BoardID Then BBS.GoToErr(58)
        If ToBoardID = 0 Then BBS.GoToErr(66)
        If CInt(BBS.ClassSetting(15)) <> 1 Then BBS.GoToErr(27)
        Dim ParentID As Integer = BBS.TopicSet_MoveTopic(BBS.BoardID, TID, ToBoardID)
        BBS.Cache.DelCache("SmallBoard_" & ParentID)
    End Sub

End Class
End Namespace
