' Handles a submitted forum post. Page_Load reads and cleans the posted title, content, icon and
' signature flag, turns the Action query value into a numeric code, and prepares the shared
' Publics object with Nav and BoardSet. SaveAndConfirm then checks posting rights and size limits,
' validates the IDs needed for the action, and dispatches to NewTitle, Edit, NewReply or NewVote.
' Finally it fills the confirmation templates. Page-level fields such as Title, Content, Length,
' FontC, PostIcon, IsShowSign and TID carry data between these steps, and TID ends as the topic ID
' shown on the confirmation.
Namespace Web

Public Class SavePost
    Inherits System.Web.UI.Page

    Private Action, TmpStr, Title, Content, Vote, PostIcon, UseSig As String
    ''' <summary>
    ''' ANum holds the action code set in Page_Load. TID starts as the topic ID from the form and is
    ''' overwritten by the ID returned from the save.
    ''' </summary>
    Private ANum, TID, ReplyID, Length, IsShowSign As Integer
    Private BBS As New ObvoTor.Forum.Components.Publics
    Private FontC As String
    Private Bold As String
    Public HTML As String

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该方法调用
        InitializeComponent()
    End Sub

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Action = Request.QueryString("Action")
        Title = ObvoTor.Forum.Model.Text.CheckStr(Request.Form("Title"))
        ' Titles that are blank after CheckStr get a fixed default, so Title is non-empty from
        ' here on.
        If Title.Trim = "" Then Title = "无标题"
        Content = ObvoTor.Forum.Model.Text.CheckStr(Request.Form("Content"))
        PostIcon = ObvoTor.Forum.Model.Text.CheckStr(Request.Form("iconid"))
        UseSig = Request.Form("usesig")
        FontC = "black"
        Bold = "0"
        IsShowSign = 0

        ' Empty content is rejected with code 26 before the action is even looked at.
        If Content = "" Then BBS.GoToErr(26)

        ' This measured length is compared with BoardSetting(3) in SaveAndConfirm.
        Length = Forum.Model.Text.Length(Content)
        If UseSig = "1" Then IsShowSign = 1

        ' Action becomes a code: 1 new, 2 edit, 3 reply, 4 poll, 5 the second reply form; anything
        ' else is 0 and rejected in SaveAndConfirm().
        Select Case Action
            Case "New"
                TmpStr = "发表贴子" : ANum = 1
            Case "Edit"
                TmpStr = "编辑贴子" : ANum = 2
            Case "Reply"
                TmpStr = "回复贴子" : ANum = 3
            Case "Vote"
                TmpStr = "发新投票" : ANum = 4
            Case "YReply"
                TmpStr = "回复贴子" : ANum = 5
            Case Else
                ANum = 0
        End Select

        ' TmpStr is left unset for an unknown action, which SaveAndConfirm then rejects through
        ' ANum 0.
        BBS.Action = TmpStr
        BBS.Nav()
        BBS.BoardSet()
        ' SaveAndConfirm() reads board and class settings, so it is built only after Nav and BoardSet.
        HTML = BBS.Head

        HTML += SaveAndConfirm()

        HTML += BBS.Footer
        BBS.Dispose()
        BBS = Nothing


    End Sub
    Private Function SaveAndConfirm() As String


        ' Each guard maps to its own error code: not a post request 4, no board 1, no user 9,
        ' unknown board 10.
        If Not BBS.ChkPost Then BBS.GoToErr(4)
        If BBS.BoardID = 0 Then BBS.GoToErr(1)
        If Not BBS.FoundUser Then BBS.GoToErr(9)
        If Not BBS.FoundBoard Then BBS.GoToErr(10)
        If CInt(BBS.BoardSetting(0)) = 1 Then BBS.GoToErr(11)    '读取版块锁定状态
        If CInt(BBS.ClassSetting(3)) = 0 Then BBS.GoToErr(12)       '发表贴子
        ' Content length is limited by BoardSetting(3) and title length by BoardSetting(2), and
        ' both failures use code 13.
        If Length > CInt(BBS.BoardSetting(3)) Then BBS.GoToErr(13)
        If Forum.Model.Text.Length(Title) > CInt(BBS.BoardSetting(2)) Then BBS.GoToErr(13)

        Select Case ANum
            Case 0 : BBS.GoToErr(1)
            Case 2, 5
                ' Editing and the second reply form need both ID and ReplyID to be numeric, while
                ' a plain reply needs only ID.
                If Not Forum.Model.Text.IsNumeric(Request.Form("ID")) Or _
                   Not Forum.Model.Text.IsNumeric(Request.Form("ReplyID")) Then
                    BBS.GoToErr(1)
                Else
                    ReplyID = CLng(Request.Form("ReplyID"))
                    TID = CLng(Request.Form("ID"))
                End If
            Case 3
                If Forum.Model.Text.IsNumeric(Request.Form("ID")) Then
                    TID = CLng(Request.Form("ID"))
                Else
                    BBS.GoToErr(1)
                End If
            Case Else
        End Select

        ' Only administrators and managers may override the default black, non-bold style.
        If BBS.IsAdmin Or BBS.IsManage Then
            If Request.Form("FontC") <> "" Then
                FontC = Request.Form("FontC")
            End If
            If Request.Form("bold") <> "" Then
                Bold = Request.Form("bold")
            End If
        End If

        ' FontC is stored as colour and bold flag joined by a bar, for example "black|0" by
        ' default or "red|1" when overridden.
        FontC = FontC & "|" & Bold

        '-----------------------
        Dim XFlag As Integer = 0

        ' XFlag is set for new topics, replies and polls but not for edits, since only those add
        ' posts to the board.
        Select Case ANum
            Case 1 : NewTitle() : XFlag = 1
            Case 2 : Edit()
            Case 3, 5 : NewReply() : XFlag = 1
            Case 4 : NewVote() : XFlag = 1
            Case Else
        End Select

        If XFlag = 1 Then
            ' Removing the parent's SmallBoard_ cache entry forces Search and other readers to
            ' reload the sub-board list, which picks up the new post.
            Dim ParentBoardID As Integer = BBS.SavePostGetParentBoardID(BBS.BoardID)
            BBS.Cache.DelCache("SmallBoard_" & ParentBoardID)
        End If

        '-----------------------
        Dim TmpTitle As String
        Dim Tmp As String

        ' The post template is filled first and then inserted into the generic message template as
        ' its content.
        BBS.Template.PageName = "Post"
        Tmp = BBS.Template.ReadTemplate("存贴信息")
        Tmp = Replace(Tmp, "{版块ID}", CStr(BBS.BoardID))
        Tmp = Replace(Tmp, "{贴子ID}", CStr(TID))
        Tmp = Replace(Tmp, "{操作信息}", TmpStr)

        BBS.Template.PageName = "Main"
        TmpTitle = BBS.Template.ReadTemplate("提示信息")
        TmpTitle = Replace(TmpTitle, "{论坛名称}", BBS.BBSName)
        TmpTitle = Replace(TmpTitle, "{页面名称}", BBS.Stats)
        TmpTitle = Replace(TmpTitle, "{提示内容}", Tmp)

        SaveAndConfirm = TmpTitle
    End Function

    ''' 发表新主题
    Private Sub NewTitle()
        ' The returned ID is the new topic's; only when the save gives none is it taken from the
        ' highest ID in BBSTopic (0 when the table is empty).
        TID = BBS.SavePostData(BBS.BoardID, BBS.MemberID, BBS.MemberName, BBS.UserIP, Title, FontC, PostIcon, Content, Length, IsShowSign)

        Dim dt As New DataTable
        If TID = 0 Then
            dt = AlridexModule.SQLData("Select top 1 ID from BBSTopic order by ID desc").Tables(0)
            If dt.Rows.Count <> 0 Then
                TID = dt.Rows(0)("ID")
            Else
                TID = 0
            End If
        End If
        dt.Dispose()
    End Sub

    '发表新调查
    Private Sub NewVote()
        Dim Vote As String = Forum.Model.Text.CheckStr(Trim(Replace(Request.Form("vote"), "|", "")))   '将调查标题的“|”去掉，避免隐藏信息中“|”的出现。
        Dim VoteArray() As String  '调查选项数组
        Dim VotePoint, TemVote As String  '调查选项统计数字符串
        ' VoteType is kept as the text "0" or "1" and converted with CInt when saved.
        Dim VoteType As String = 0
        If Request.Form("VoteType") = "1" Then VoteType = 1

        If Vote = "" Then BBS.GoToErr(14)

        ' Each poll option is one line of the submitted text. Lines that are empty or a single
        ' space are skipped.
        VoteArray = Split(Vote, vbCrLf)
        Dim I, ANum As Integer
        ANum = 0
        For I = 0 To UBound(VoteArray)
            If VoteArray(I) <> "" And VoteArray(I) <> " " Then
                TemVote = TemVote & VoteArray(I) & "|"
                VotePoint = VotePoint & "0" & "|"
            End If
            ' The loop exits after index 11, so at most twelve lines are examined, blank ones
            ' included.
            If I > 10 Then
                Exit For
            End If
        Next
        ' The trailing bar is removed. For example, "Red", "Blue", "" and "Green" give TemVote
        ' "Red|Blue|Green" and VotePoint "0|0|0".
        If Len(TemVote) > 0 Then
            TemVote = Left(TemVote, Len(TemVote) - 1)
            VotePoint = Left(VotePoint, Len(VotePoint) - 1)
        End If

        If TemVote = "" Then BBS.GoToErr(14)

        TID = BBS.SavePostData(BBS.BoardID, BBS.MemberID, BBS.MemberName, BBS.UserIP, Title, FontC, PostIcon, Content, Length, IsShowSign, TemVote, VotePoint, CInt(VoteType))

        Dim dt As New DataTable
        If TID = 0 Then
            dt = AlridexModule.SQLData("Select top 1 ID from BBSTopic order by ID desc").Tables(0)
            If dt.Rows.Count <> 0 Then
                TID = dt.Rows(0)("ID")
            Else
                TID = 0
            End If
        End If
        dt.Dispose()
    End Sub

    '回复贴子
    Private Sub NewReply()
        Dim MainTopicRow() As DataRow
        Dim TmpText As String

        ' Row columns used here are 0 for the topic title, 1 for the lock flag and 2 for the
        ' author name.
        MainTopicRow = BBS.SavePostTopicChkLock(BBS.BoardID, TID)

        If MainTopicRow.Length = 0 Then BBS.GoToErr(18)
        ' A lock flag of 1 stops the reply with code 19.
        If MainTopicRow(0)(1) = 1 Then BBS.GoToErr(19)
        ' Replying to one's own topic is governed by ClassSetting(4), and replying to others'
        ' topics by ClassSetting(5).
        If MainTopicRow(0)(2) = BBS.MemberName Then
            If CInt(BBS.ClassSetting(4)) = 0 Then BBS.GoToErr(20)
        Else
            If CInt(BBS.ClassSetting(5)) = 0 Then BBS.GoToErr(21)
        End If

        ' The parent topic's title is passed in the title position of SavePostData, not the
        ' submitted Title.
        TmpText = MainTopicRow(0)(0)
        TID = BBS.SavePostData(BBS.BoardID, TID, BBS.MemberID, BBS.MemberName, BBS.UserIP, TmpText, PostIcon, Content, Length, IsShowSign)
    End Sub

    '编辑贴子
    Private Sub Edit()
        Dim MainTID As Integer = 0
        Dim MainTopicRow(), MainReplyRow() As DataRow


        MainTopicRow = BBS.SavePostTopicChkLock(BBS.BoardID, TID)

        If MainTopicRow.Length = 0 Then BBS.GoToErr(24)
        If MainTopicRow(0)(1) = 1 Then BBS.GoToErr(25)


        ' The first column of this row decides whether the edited post is treated as the topic's
        ' main post.
        MainReplyRow = BBS.SavePostEdit(ReplyID)

        If MainReplyRow(0)(0) = 1 Then
            If Title = "" Then BBS.GoToErr(26)
            MainTid = 1
        End If

        ' MainTid is passed as 1 when that column is 1, and 0 otherwise.
        BBS.SavePostEdit(BBS.BoardID, TID, ReplyID, Title, Content, Length, PostIcon, MainTid)

    End Sub

End Class

End Namespace
