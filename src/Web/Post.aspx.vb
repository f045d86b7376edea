Imports ObvoTor.Forum.Components.SqlDmo
Imports ObvoTor.Forum.Model
Namespace Web
Public Class Post
    Inherits System.Web.UI.Page
#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '以下占位符声明是 Web 窗体设计器所必需的。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面的代码。 
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' BBS is the page-wide forum helper. Page_Load sets its Action, builds every section through
    ''' it, then disposes it and sets it to Nothing.
    ''' </summary>
    Dim BBS As New Forum.Components.Publics
    ''' <summary>
    ''' HTML collects the whole rendered page. It is Public so the page markup can write it out.
    ''' </summary>
    Public HTML As String
    Dim Action As String
    ''' <summary>
    ''' ANum encodes the action: 1 New, 2 Edit, 3 Reply, 4 Vote, 5 YReply, 0 anything else. PostTop
    ''' and PostForm branch on this number, not on the Action text.
    ''' </summary>
    Dim ANum As Int32
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Action = Request.QueryString("Action")
        Dim ActionName As String
        ' An unrecognised or missing Action leaves ActionName unassigned and ANum at 0, and
        ' PostTop turns that into error 1.
        Select Case Action
            Case "New"
                ActionName = "发新贴子"
                ANum = 1
            Case "Edit"
                ActionName = "编辑贴子"
                ANum = 2
            Case "Reply"
                ActionName = "回复贴子"
                ANum = 3
            Case "Vote"
                ActionName = "发新投票"
                ANum = 4
            Case "YReply"
                ActionName = "回复贴子"
                ANum = 5
            Case Else
                ANum = 0
        End Select
        BBS.Action = ActionName
        '判断论坛是否关闭
        BBS.Nav()
        HTML = BBS.Head()
        ' PostTop must run before PostForm because it parses TID and ReplyID, which PostForm,
        ' ReplyEdit and TReply read.
        HTML = HTML & PostTop()
        HTML = HTML & PostForm()
        HTML = HTML & PostBottom()
        HTML = HTML & BBS.Footer()
        BBS.Dispose()
        BBS = Nothing
    End Sub
    '验证权限
    Dim TID As Int32
    ''' <summary>
    ''' TID and ReplyID stay 0 unless PostTop parses them. New and Vote never set either one, and
    ''' Reply sets only TID.
    ''' </summary>
    Dim ReplyID As Int32
    Function PostTop() As String
        If BBS.BoardID = 0 Then BBS.GoToErr(1)       '参数传输出错
        If BBS.FoundUser = False Then BBS.GoToErr(9)
        If BBS.FoundBoard = False Or IsArray(BBS.BoardSetting) = False Then BBS.GoToErr(10)
        '判断动作参数
        If ANum = 0 Then
            BBS.GoToErr(1)
        ElseIf ANum = 2 Or ANum = 5 Then
            ' Edit and YReply need both ID and ReplyID to be numeric. If either one fails, error 1
            ' is raised.
            If Text.IsNumeric(Request.QueryString("ID")) = False Or Text.IsNumeric(Request.QueryString("ReplyID")) = False Then
                BBS.GoToErr(1)
            Else
                ReplyID = CLng(Request.QueryString("ReplyID"))
                TID = CLng(Request.QueryString("ID"))
            End If
        ElseIf ANum = 3 Then
            If Text.IsNumeric(Request.QueryString("ID")) = True Then
                TID = CLng(Request.QueryString("ID"))
            Else
                BBS.GoToErr(1)
            End If
        End If
        If CInt(BBS.BoardSetting(0)) = 1 Then BBS.GoToErr(11)   '分区下
        ' The ClassSetting(3) check runs for every action, including edits and replies, not only
        ' new threads.
        If CInt(BBS.ClassSetting(3)) = 0 Then BBS.GoToErr(12)   '此用户组不允许发新贴
        If ANum = 4 Then
            ' A vote also needs ClassSetting(7) to be nonzero, on top of the general posting check
            ' above.
            If CInt(BBS.ClassSetting(7)) = 0 Then BBS.GoToErr(27)   '此用户组不允许发起投票
        End If
        If ANum = 2 Then
            If CInt(BBS.BoardSetting(0)) = 1 Then BBS.GoToErr(22)   '此版块已经被锁定不能进行任何操作
            If CInt(BBS.ClassSetting(9)) = 0 Then BBS.GoToErr(23)   '此用户组不允许编辑自己的帖子
        End If
        '所有代码完毕
        BBS.Template.PageName = "Post"
        Dim TStr As String = BBS.Template.ReadTemplate("发贴头部")
        TStr = Replace(TStr, "{论坛名称}", BBS.BBSName)
        TStr = Replace(TStr, "{版块ID}", BBS.BoardID)
        TStr = Replace(TStr, "{页面名称}", BBS.BoardName)
        TStr = Replace(TStr, "{动作名称}", BBS.Action)
        Return TStr
    End Function
    '发贴页脚
    Function PostBottom() As String
        BBS.Template.PageName = "Post"
        Dim TStr As String = BBS.Template.ReadTemplate("发贴底部")
        Return TStr
    End Function
    '发贴部分
    Private Function PostForm() As String
        BBS.Template.PageName = "Post"
        Dim CTitle As String = ""
        ' Only admins or managers get the coloured-title block. Everyone else gets an empty
        ' string, so the placeholder is simply removed.
        If BBS.IsAdmin = True Or BBS.IsManage = True Then CTitle = BBS.Template.ReadTemplate("彩色标题")
        Dim TStr As String = BBS.Template.ReadTemplate("发贴部分")
        TStr = Replace(TStr, "{版块ID}", BBS.BoardID)
        TStr = Replace(TStr, "{贴子ID}", TID)
        TStr = Replace(TStr, "{回复ID}", ReplyID)
        TStr = Replace(TStr, "{用户名}", BBS.MemberName)
        ' Action is raw query-string text, so it is HTML-encoded before going into the form. The
        ' other substituted values are numbers or the member name.
        TStr = Replace(TStr, "{提交动作}", Server.HtmlEncode(Action))
        TStr = Replace(TStr, "{彩色标题}", CTitle)
        If ANum = 4 Then
            TStr = Replace(TStr, "{投票部分}", VoteStr)
        Else
            TStr = Replace(TStr, "{投票部分}", "")
        End If
        ' Action=Reply gives ANum 3, so content and title are blank. YReply gives ANum 5, so the
        ' content holds the quote from TReply and the title is blank. Edit gives ANum 2, so both
        ' are filled from ReplyEdit.
        Select Case ANum
            Case 1, 3, 4
                TStr = Replace(TStr, "{贴子内容}", "")
                TStr = Replace(TStr, "{贴子标题}", "")
            Case 2
                Dim rt() As String
                rt = ReplyEdit()
                TStr = Replace(TStr, "{贴子内容}", rt(1))
                TStr = Replace(TStr, "{贴子标题}", rt(0))
            Case 5
                TStr = Replace(TStr, "{贴子内容}", TReply())
                TStr = Replace(TStr, "{贴子标题}", "")
        End Select
        Return TStr
    End Function
    '投票部分
    Private Function VoteStr() As String
        Dim TStr As String = BBS.Template.ReadTemplate("投票部分")
        Return TStr
    End Function
    '编辑贴子
    Private Function ReplyEdit() As String()
        ' rt(2) declares three slots, but only index 0 (title) and index 1 (content) are filled.
        Dim rt(2) As String
        Dim rs As DataRow()
        ' This first lookup, by board and thread, checks the thread itself. Item(1) = 1 on that
        ' row means it is locked.
        rs = BBS.GetPostData(BBS.BoardID, TID)
        If rs.Length = 0 Then
            BBS.GoToErr(24)
        End If
        If rs(0).Item(1) = 1 Then
            BBS.GoToErr(25) '这主题已经锁定不能再编辑
        End If
        ' This second lookup adds ReplyID to fetch the exact post. Item(0) is used as the title,
        ' Item(1) as the content and Item(2) is compared with the member name.
        rs = BBS.GetPostData(BBS.BoardID, TID, ReplyID)
        If rs.Length = 0 Then
            BBS.GoToErr(24)
        End If
        ' When the post belongs to someone else, a manager must also pass FoundManage.
        ' Independently of that, ClassSetting(15) must be nonzero for anyone.
        If rs(0).Item(2) <> BBS.MemberName Then
            If BBS.IsManage = True Then
                If Not BBS.FoundManage() Then
                    BBS.GoToErr(23)       '不能编辑别人的贴子
                End If
            End If
            If CInt(BBS.ClassSetting(15)) = 0 Then
                BBS.GoToErr(23)       '不能编辑别人的贴子
            End If
        End If
        rt(0) = rs(0).Item(0)
        rt(1) = rs(0).Item(1)
        Return rt
    End Function
    '回复贴子
    Private Function TReply() As String
        Dim rs As DataRow()
        ' The quoted post is looked up by ReplyID alone. Item(0) becomes the quoted body and
        ' Item(1) and Item(2) go into the header line. With no row found, TReply returns its
        ' default Nothing.
        rs = BBS.GetPostData(ReplyID)
        If rs.Length <> 0 Then
            TReply = "[QUOTE][B]以下是引用[I]" & rs(0).Item(1) & "在" & rs(0).Item(2) & "[/I]的发言：[/B]" & ControlChars.Cr & rs(0).Item(0) & "[/QUOTE]"
        End If
    End Function
    
End Class
End Namespace
