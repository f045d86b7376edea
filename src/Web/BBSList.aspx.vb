Imports ObvoTor.Forum.Model

Namespace Web

    Public Class BBSList
        Inherits System.Web.UI.Page

        ' 所有的操作在这定义。
        Dim BBS As New ObvoTor.Forum.Components.Publics

#Region "Html"
        Public HTML As String

#End Region
        Dim Temp As String
        Dim Digest As String
        Dim TStr As String
        Dim RecordCount As Integer
        Dim TNum As Integer
        '-----------------------------------------------------------------------------
        ' 模块名：页面加载
        ' 功能： 页面加载时的操作.  
        ' 参数：无
        ' 返回: 解释信息
        ' 错误：无
        ' 日期: 2005-1-22
        '-----------------------------------------------------------------------------

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' A BoardID of 0 is rejected with error code 1 before any output is built; every later
            ' step keys caches, templates and queries on this board.
            If BBS.BoardID = 0 Then
                BBS.GoToErr(1)
            End If
            ' The Type query value switches between the digest listing (TNum 1) and the normal
            ' listing (TNum 0). TNum then chooses the cache key, the query filter and whether
            ' pinned topics are shown.
            Digest = Request.QueryString("Type")
            If Digest = "Digest" Then
                TStr = "论坛精华贴"
                TNum = 1
            Else
                TStr = "贴子列表"
                TNum = 0
            End If
            ' The parts are concatenated in a fixed order that the methods depend on. ListTitle
            ' must run before BBSListBotton, because it sets RecordCount and configures BBS.Pages,
            ' which the bottom part reads to decide on the pager.
            BBS.Nav()
            BBS.BoardSet()
            BBS.Action = TStr
            HTML = BBS.Head
            HTML += BBSListTop()
            HTML += ListTitle()
            HTML += BBSListBotton()
            HTML += BBS.Footer
            ' BBS is disposed only after every part has been rendered, since each helper reads
            ' from it.
            BBS.Dispose()
            BBS = Nothing
        End Sub

        '-----------------------------------------------------------------------------
        ' 模块名：显示贴子列表的头部
        ' 功能： 显示贴子列表的头部.  
        ' 参数：无
        ' 返回: 解释信息
        ' 错误：无
        ' 日期: 2005-1-22
        '-----------------------------------------------------------------------------
        ' 使用示例
        ' Response.Write  BBSListTop()
        '-----------------------------------------------------------------------------
        Private Function BBSListTop() As String

            ' BBS.Cache is one shared object, and each user of it sets Name and Reloadtime before
            ' reading. The per-board online count is stored under its own key and recomputed
            ' through OnlineCountData whenever the entry is empty.
            BBS.Cache.Name = "BoardOnline_" & BBS.BoardID
            BBS.Cache.Reloadtime = 5
            Dim OnlineNum
            If BBS.Cache.IsEmpty = False Then
                OnlineNum = BBS.Cache.Value
            Else
                OnlineNum = BBS.OnlineCountData(BBS.BoardID)
                BBS.Cache.Value = OnlineNum
            End If
            ' PageName is set only here, so the later ReadTemplate calls in ListTitle,
            ' BBSListBotton and ListInfo all read sections of the BBSList template. That works
            ' only because this method runs first.
            BBS.Template.PageName = "BBSList"
            Dim ListHead As String
            ListHead = BBS.Template.ReadTemplate("标题头部")
            ListHead = Replace(ListHead, "{论坛名称}", BBS.BBSName)
            ListHead = Replace(ListHead, "{页面名称}", BBS.BoardName)
            ListHead = Replace(ListHead, "{动作名称}", BBS.Action)
            ListHead = Replace(ListHead, "{版块ID}", BBS.BoardID)
            ListHead = Replace(ListHead, "{版块名称}", BBS.BoardName)
            ListHead = Replace(ListHead, "{版主名单}", BBS.Manager)
            ListHead = Replace(ListHead, "{在线总数}", BBS.OnlineCount)
            ListHead = Replace(ListHead, "{版块人数}", OnlineNum)
            Return ListHead
        End Function

        '-----------------------------------------------------------------------------
        ' 模块名：显示贴子列表底部
        ' 功能： 显示贴子列表底部.  
        ' 参数：无
        ' 返回: 解释信息
        ' 错误：无
        ' 日期: 2005-1-22
        '-----------------------------------------------------------------------------
        ' 使用示例
        ' Response.Write  BBSListBotton()
        '-----------------------------------------------------------------------------
        Private Function BBSListBotton() As String
            Dim ft As String = ""
            ' The quick-post section is filled in only for a logged-in user; otherwise its
            ' placeholder is replaced with an empty string.
            If BBS.FoundUser = True Then '判断是否有登陆
                ft = BBS.Template.ReadTemplate("快速发贴")
                ft = Replace(ft, "{版块ID}", BBS.BoardID)
            End If
            Temp = BBS.Template.ReadTemplate("标题底部")
            Temp = Replace(Temp, "{快速发贴}", ft)
            Dim PageNumlist As String
            ' RecordCount comes from ListTitle. When it is zero, the pager placeholder is left
            ' empty instead of calling ShowPage.
            If RecordCount > 0 Then

                PageNumlist = BBS.Pages.ShowPage()
            Else
                PageNumlist = ""
            End If
            Temp = Replace(Temp, "{翻页}", PageNumlist)
            BBSListBotton = Temp

        End Function

        '-----------------------------------------------------------------------------
        ' 模块名：取得标题列表
        ' 功能： 取得标题列表.  
        ' 参数：无
        ' 返回: List
        ' 错误：无
        ' 日期: 2005-1-22
        '-----------------------------------------------------------------------------
        ' 使用示例
        ' Response.Write  ListTitle()
        '-----------------------------------------------------------------------------

        Private Function ListTitle() As String
            Dim Title As String
            Dim CacheName As String
            Dim Rs() As DataRow
            Dim PageStr As String = Request.QueryString("Page")
            ' A missing or non-numeric Page value falls back to page 1.
            If Model.Text.IsNumeric(PageStr) = True Then
                BBS.Pages.PageIndex = CInt(PageStr)
            Else
                BBS.Pages.PageIndex = 1
            End If
            Dim PURL As String
            If TNum = 1 Then '精华
                ' The digest view is refused with error code 7 when ClassSetting(2) is 0.
                If CInt(BBS.ClassSetting(2)) = 0 Then
                    BBS.GoToErr(7)
                End If
                ' The digest and normal counts use separate cache keys, so one board's two
                ' listings never share a cached total. Pages.Other gets the query string for this
                ' listing, including Type=Digest in the digest case.
                CacheName = "BBSList_Digest_" & BBS.BoardID
                PURL = "BoardID=" & BBS.BoardID & "&Type=Digest"
            Else
                CacheName = "BBSList_" & BBS.BoardID
                PURL = "BoardID=" & BBS.BoardID
            End If
            BBS.Pages.PageSize = 20
            BBS.Pages.Other = PURL
            BBS.Pages.PageJs = "Pages"
            BBS.Cache.Name = CacheName
            BBS.Cache.Reloadtime = 20
            ' Only the total count is cached, with Reloadtime 20. The page of rows is always
            ' fetched fresh, 20 per page, using PageIndex and PageSize.
            If BBS.Cache.IsEmpty = False Then
                RecordCount = BBS.Cache.Value
            Else
                RecordCount = BBS.ListTopicCount(BBS.BoardID, TNum)
                BBS.Cache.Value = RecordCount
            End If
            BBS.Pages.RecordCount = RecordCount  '总记录数 
            Rs = BBS.ListTopic(BBS.BoardID, BBS.Pages.PageIndex, BBS.Pages.PageSize, 0, TNum)
            ' Title is filled only when both the count and the fetched rows are non-empty.
            If RecordCount <= 0 Or Rs.Length = 0 Then
            Else
                Title = ListInfo(Rs)
            End If

            ' Pinned topics are prepended only on page 1 of the normal listing, never in the
            ' digest view.
            If BBS.Pages.PageIndex = 1 And TNum = 0 Then
                Title = GetTopTopic() & Title
            End If
            ListTitle = BBS.Template.ReadTemplate("标题列表")
            ' The bad-word filter runs once over the whole assembled list, which includes both
            ' pinned and normal rows.
            ListTitle = Replace(ListTitle, "{循环标题列表}", ChkBadWords(Title, BBS.BadWords))
        End Function

        '-----------------------------------------------------------------------------
        ' 模块名：获得置顶帖
        ' 功能： 获得置顶帖.  
        ' 参数：无
        ' 返回: List
        ' 错误：无
        ' 日期: 2005-1-22
        '-----------------------------------------------------------------------------
        ' 使用示例
        ' Response.Write  GetTopTopic()
        '-----------------------------------------------------------------------------
        Private Function GetTopTopic() As String
            ' Pinned topic rows are cached as a DataRow array per board, with Reloadtime 120, and
            ' are rendered by ListInfo just like normal rows.
            BBS.Cache.Name = "TopTopic_" & BBS.BoardID
            BBS.Cache.Reloadtime = 120
            Dim Rs() As DataRow
            If BBS.Cache.IsEmpty = False Then
                Rs = BBS.Cache.Value
            Else
                Rs = BBS.TopicTop(BBS.BoardID)
                BBS.Cache.Value = Rs
            End If
            Return ListInfo(Rs)
        End Function

        ''' <summary>
        ''' Each row fills one copy of the row template and is appended to the result. Column use: 0
        ''' topic ID, 1 board ID, 2 title, 3 author, 4 post date, 5 views, 6 replies, 9 type code,
        ''' 10 vote flag, 11 votes, 12 last replier, 13 last reply time, 14 style, 15 icon.
        ''' </summary>
        Private Function ListInfo(ByVal Rs() As DataRow) As String
            Temp = BBS.Template.ReadTemplate("循环标题列表")
            ' These locals shadow the class fields TStr and TNum, so the TNum chosen in Page_Load
            ' is not overwritten here.
            Dim TStr As String
            Dim TNum As Integer
            Dim StrTemp() As String
            Dim key As String = BBS.Template.ReadTemplate("查看贴子跳转")
            Dim i As Integer
            Dim TopicTitle, FolderImg, Face, FlyTop, Vote As String
            For i = 0 To Rs.Length - 1
                Vote = ""
                FlyTop = ""
                TopicTitle = CStr(Rs(i)(2))
                ' The title is HTML-encoded before the bold and font tags are added, so those tags
                ' still render while the title text itself is escaped.
                TopicTitle = HTMLEnCode(TopicTitle)
                ' Column 14 holds "color|bold" and must contain a "|". A bold flag of "1" adds
                ' <B>, and a colour other than empty or "black" adds a FONT tag.
                StrTemp = Split(CStr(Rs(i)(14)), "|")
                If StrTemp(1) = "1" Then
                    TopicTitle = "<B>" & TopicTitle & "</B>"
                End If
                If LCase(StrTemp(0)) <> "black" And StrTemp(0) <> "" Then
                    TopicTitle = "<FONT  COLOR=" & StrTemp(0) & ">" & TopicTitle & "</FONT>"
                End If
                TStr = Replace(Temp, "{帖子标题}", TopicTitle)
                ' TNum is the reply count divided by 10, rounded up. For example, 25 replies gives
                ' 2, plus 1 for the remainder, so 3; 20 replies gives exactly 2. A jump link is
                ' added only above 2.
                If (Rs(i)(6) Mod 10) = 0 Then
                    TNum = Rs(i)(6) \ 10
                Else
                    TNum = (Rs(i)(6) \ 10) + 1
                End If
                If TNum > 2 Then
                    FlyTop = Replace(key, "{版块ID}", Rs(i)(1))
                    FlyTop = Replace(FlyTop, "{贴子ID}", Rs(i)(0))
                    FlyTop = Replace(FlyTop, "{跳页}", TNum)
                End If
                If Rs(i)(15) <> "" Then
                    Face = "<img Src='Images/Icon/" & Rs(i)(15) & "'>"
                Else
                    Face = ""
                End If

                ' Column 10 equal to 0 marks a normal topic, whose folder image comes from type
                ' codes 1 to 4, or from the reply count (hot above 10). Any other value marks a
                ' vote, which shows the vote count, and type 4 swaps in the lock image.
                If Rs(i)(10) = 0 Then
                    Select Case Rs(i)(9)
                        Case 1
                            FolderImg = "BEST_Folder.gif"
                        Case 2
                            FolderImg = "Top_Folder.gif"
                        Case 3
                            FolderImg = "AllTop_Folder.gif"
                        Case 4
                            FolderImg = "Lock_Folder.gif"
                        Case Else
                            If Rs(i)(6) > 10 Then
                                FolderImg = "Hot_Folder.gif"
                            Else
                                FolderImg = "Folder.gif"
                            End If
                    End Select
                Else
                    FolderImg = "VOTE_Folder.gif"
                    Vote = "&nbsp;&nbsp;票数:" & Rs(i)(11)
                    If Rs(i)(9) = 4 Then
                        FolderImg = "LockFolder.gif"
                    End If
                End If
                TStr = Replace(TStr, "{版块ID}", Rs(i)(1))
                TStr = Replace(TStr, "{贴子ID}", Rs(i)(0))
                TStr = Replace(TStr, "{投票数}", Vote)
                TStr = Replace(TStr, "{帖子类型图片}", FolderImg)
                TStr = Replace(TStr, "{图标}", Face)
                TStr = Replace(TStr, "{快速翻页}", FlyTop)
                TStr = Replace(TStr, "{主题发表者}", Rs(i)(3))
                ' FormatDateTime style 2 is the short date. The last-reply time below adds style
                ' 4, the short time.
                TStr = Replace(TStr, "{发表日期}", FormatDateTime(Rs(i)(4), 2))
                TStr = Replace(TStr, "{回复}", Rs(i)(6))
                TStr = Replace(TStr, "{查看}", Rs(i)(5))
                TStr = Replace(TStr, "{主题发表者}", Rs(i)(3))
                TStr = Replace(TStr, "{最后回贴作者}", Rs(i)(12))
                TStr = Replace(TStr, "{最后回贴时间}", FormatDateTime(Rs(i)(13), 2) & "&nbsp;" & FormatDateTime(Rs(i)(13), 4))
                ListInfo = ListInfo & TStr
            Next
        End Function

#Region " Web 窗体设计器生成的代码 "

        '该调用是 Web 窗体设计器所必需的。
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        '注意: 以下占位符声明是 Web 窗体设计器所必需的。
        Private designerPlaceholderDeclaration As System.Object

        ''' <summary>
        ''' Runs at Init, before Page_Load, so the designer setup happens before rendering.
        ''' </summary>
        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            '不要使用代码编辑器修改此方法。
            '请使用 Web 窗体设计器修改此方法。
            InitializeComponent()
        End Sub

#End Region
    End Class

End Namespace
