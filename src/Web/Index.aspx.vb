#Region "Namespaces"
Imports System.Web
Imports ObvoTor.Forum.Components
Imports ObvoTor.Forum.Model
#End Region

Namespace Web
''' <summary>
''' 版块主页
''' </summary>
Public Class Index
    Inherits System.Web.UI.Page

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' The per-request helper behind every section of this page. Page_Load disposes it and sets it
    ''' to Nothing at the end, so every builder method has to run before that point.
    ''' </summary>
    Private BBS As New Publics
    Public HTML As String
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles MyBase.Init
        '
        'CODEGEN: This call is required by the ASP.NET Web Form Designer.
        '
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles MyBase.Load
        ' Stats and BoardID are set before Nav() and Head() are called, so both values are in
        ' place when the shared header is built.
        BBS.Stats = "论坛首页"
        BBS.BoardID = 0
        BBS.Nav()
        HTML = BBS.Head()
        ' The sections are appended in their on-screen order: index top, zone and board list,
        ' links, online count, bottom block, then the shared footer.
        HTML += IndexTop()
        HTML += ListBoard()
        HTML += Link()
        HTML += ShowOnline()
        HTML += IndexBotton()
        HTML += BBS.Footer()
        BBS.Dispose()
        BBS = Nothing
    End Sub
    ''' <summary>
    ''' 列出论坛中的所有版块和所有分区
    ''' </summary>
    Private Function ListBoard() As String
        Dim BigBoard As DataRow() '从缓存中读出的BigBoard值
        Dim SmallBoard As DataRow() '从缓存中读出的SamllBoard值
        Dim BoardImg As String
        Dim ListBoardAllStr As String '存放遍循环版块数据的变量
        Dim ListTopicAllStr As String '存放遍循环主题数据的变量
        Dim ListBoardStr As String '循环论坛版块
        Dim BigBoardStr As String '存放遍循环分区数据库表
        Dim ListTopicStr As String '循环论坛主体
        Dim LastTopicStr As String '临时存放最后一帖的字符串
        Dim LastTopictitle As String '现在变量
        Dim LastTopicInfo As String '列表主体
        Dim LastReplyTemplate As String
        Dim SplitStr As String()
        Dim BoardStats As String
        ' Each template is read once, outside the loops. Replace returns a new string, so these
        ' originals stay intact and serve as patterns for every row.
        LastReplyTemplate = BBS.Template.ReadTemplate("最后回贴")
        ListBoardStr = BBS.Template.ReadTemplate("循环论坛版块")
        BigBoardStr = BBS.Template.ReadTemplate("分区版块")
        ' Each zone row uses Item(0) as its id and Item(1) as its display name. If the cache
        ' returns no zones, ListTopicAllStr is never assigned and the function returns Nothing,
        ' which appends as empty text in Page_Load.
        BBS.Cache.Name = "BigBoard"
        BigBoard = BBS.Cache.Value
        If BigBoard.Length > 0 Then
            For BigBoard_LoopID As Integer = 0 To BigBoard.Length - 1
                ' The board list is cached per zone; for example, zone id 3 uses the key
                ' "SmallBoard_3". On a miss, ReloadSmallBoard refills the entry, and Value is then
                ' read under the same Name.
                BBS.Cache.Name = "SmallBoard_" & BigBoard(BigBoard_LoopID).Item(0)
                If BBS.Cache.IsEmpty() Then
                    BBS.ReloadSmallBoard(CInt(BigBoard(BigBoard_LoopID).Item(0)))
                End If
                SmallBoard = BBS.Cache.Value
                ' This is reset for each zone, so one zone's boards never carry into the next
                ' zone's block.
                ListBoardAllStr = ""
                For SmallBoard_LoopID As Integer = 0 To SmallBoard.Length - 1
                    BoardImg = ""
                    ' Board row columns used here: Item(1) id, Item(2) name, Item(3)
                    ' authentication flag, Item(4) image URL, Item(5) description, Item(6)
                    ' moderators, Item(7) topic count, Item(8) post count, Item(9) last-post data
                    ' and Item(10) comma-separated settings.
                    ListTopicStr = Replace(ListBoardStr, "{版块名称}", SmallBoard(SmallBoard_LoopID).Item(2))
                    ' Only the first comma field of Item(10) picks the icon. For example, "1,0"
                    ' gives 1 and selects the lock image, while any other number selects the
                    ' normal one; a non-numeric first field makes CInt throw.
                    If CInt(Split(SmallBoard(SmallBoard_LoopID).Item(10), ",")(0)) = 1 Then
                        ListTopicStr = Replace(ListTopicStr, "{状态图片}", "Lock_forum.gif")
                    Else
                        ListTopicStr = Replace(ListTopicStr, "{状态图片}", "Red_forum.gif")
                    End If
                    ' The image tag is built only when Item(4) is non-empty. Otherwise the
                    ' placeholder is replaced with an empty string.
                    If Not SmallBoard(SmallBoard_LoopID).Item(4) = "" Then
                        BoardImg = "<img src='" & SmallBoard(SmallBoard_LoopID).Item(4) & "' border='0' align=left>"
                    End If
                    ListTopicStr = Replace(ListTopicStr, "{版块图片}", BoardImg)
                    ListTopicStr = Replace(ListTopicStr, "{版块ID}", SmallBoard(SmallBoard_LoopID).Item(1))
                    ListTopicStr = Replace(ListTopicStr, "{版主名单}", SmallBoard(SmallBoard_LoopID).Item(6))
                    ListTopicStr = Replace(ListTopicStr, "{版块说明}", SmallBoard(SmallBoard_LoopID).Item(5))
                    ListTopicStr = Replace(ListTopicStr, "{主题数}", SmallBoard(SmallBoard_LoopID).Item(7))
                    ListTopicStr = Replace(ListTopicStr, "{贴子数}", SmallBoard(SmallBoard_LoopID).Item(8))
                    ' A flag of 1 replaces the last-post summary with a fixed notice, so Item(9)
                    ' is not read for such boards.
                    If CInt(SmallBoard(SmallBoard_LoopID).Item(3)) = 1 Then
                        LastTopicStr = "&nbsp;<br>认证论坛，认证用户进入浏览<br>&nbsp;"
                    Else
                        BoardStats = SmallBoard(SmallBoard_LoopID).Item(9)
                        If BoardStats = "" Then
                            LastTopicStr = "&nbsp;<br>本版暂无贴子<br>&nbsp;"
                        Else
                            ' Item(9) holds title|||author|||time|||id. For example,
                            ' "Hi|||tom|||t|||42" splits into four parts, and "42" becomes the
                            ' reply id. At least four parts are required, or the indexes below go
                            ' out of range.
                            SplitStr = Split(BoardStats, "|||")
                            LastTopictitle = SplitStr(0)
                            ' Titles of 18 or more characters are cut to their first 18. The cut
                            ' happens before HTML encoding, so an encoded entity is never split.
                            If Text.Length(LastTopictitle) >= 18 Then
                                LastTopictitle = Text.Left(LastTopictitle, 18)
                            End If
                            LastTopicStr = Replace(LastReplyTemplate, "{最后回复帖子标题}", Text.HTMLEnCode(LastTopictitle))
                            LastTopicStr = Replace(LastTopicStr, "{版块ID}", SmallBoard(SmallBoard_LoopID).Item(1))
                            LastTopicStr = Replace(LastTopicStr, "{最后回复人名}", SplitStr(1))
                            LastTopicStr = Replace(LastTopicStr, "{最后回复时间}", SplitStr(2))
                            LastTopicStr = Replace(LastTopicStr, "{最后回复ID}", SplitStr(3))
                        End If
                    End If
                    ListTopicStr = Replace(ListTopicStr, "{最后回贴}", LastTopicStr)
                    ListBoardAllStr &= ListTopicStr
                Next
                ' The zone template wraps all of its boards: the zone name goes in from Item(1),
                ' and the joined board rows go into the loop placeholder.
                LastTopicInfo = Replace(BigBoardStr, "{分区名称}", BigBoard(BigBoard_LoopID).Item(1))
                LastTopicInfo = Replace(LastTopicInfo, "{循环论坛版块}", ListBoardAllStr)
                ListTopicAllStr &= LastTopicInfo
            Next
        End If
        Return ListTopicAllStr
    End Function
    ''' <summary>
    ''' 返回主页头部
    ''' </summary>
    Private Function IndexTop() As String
        ' This selects the Index page templates. ListBoard, Link, ShowOnline and IndexBotton read
        ' templates later without setting PageName, so they rely on this assignment running first.
        BBS.Template.PageName = "Index"
        Dim IndexHead As String

        IndexHead = BBS.Template.ReadTemplate("论坛主页头部")
        IndexHead = Replace(IndexHead, "{论坛名称}", BBS.BBSName)
        ' Signed-in visitors get their own values. Guests get 0 points, the guest grade, no
        ' message text, the current time as their last visit, and an empty name.
        If BBS.FoundUser = True Then
            IndexHead = Replace(IndexHead, "{用户积分}", BBS.MyPoints)  '用户
            IndexHead = Replace(IndexHead, "{用户等级}", BBS.MyGradeName)
            IndexHead = Replace(IndexHead, "{短信息}", "短信息:" & BBS.MyMessageCount)
            IndexHead = Replace(IndexHead, "{现在时间}", BBS.BBSNowTime)
            IndexHead = Replace(IndexHead, "{上次访问时间}", BBS.MyLastLoginTime)
            IndexHead = Replace(IndexHead, "{用户名}", BBS.MemberName)
        Else
            IndexHead = Replace(IndexHead, "{用户积分}", 0)
            IndexHead = Replace(IndexHead, "{用户等级}", "游客")
            IndexHead = Replace(IndexHead, "{短信息}", "")
            IndexHead = Replace(IndexHead, "{现在时间}", BBS.BBSNowTime)
            IndexHead = Replace(IndexHead, "{上次访问时间}", BBS.BBSNowTime)
            IndexHead = Replace(IndexHead, "{用户名}", "")
        End If
        ' Forum-wide totals are filled in for both signed-in users and guests.
        IndexHead = Replace(IndexHead, "{论坛主题}", BBS.AllTopicCount)
        IndexHead = Replace(IndexHead, "{论坛贴子}", BBS.AllReplyCount)
        IndexHead = Replace(IndexHead, "{论坛会员}", BBS.UserCount)
        IndexHead = Replace(IndexHead, "{新进会员}", BBS.NewUser)
        Return IndexHead
    End Function
    '''<summary>
    ''' 底部版权一行
    ''' </summary>
    Private Function IndexBotton() As String
        Dim CopyRight As String
        CopyRight = BBS.Template.ReadTemplate("论坛主页底部")
        Return CopyRight
    End Function
    ''' <summary>
    ''' 显示在线角色
    ''' </summary>
    Private Function ShowOnline() As String
        Dim OnlineBlock As String
        OnlineBlock = BBS.Template.ReadTemplate("在线用户")
        OnlineBlock = Replace(OnlineBlock, "{在线总数}", BBS.OnlineCount)
        Return OnlineBlock
    End Function
    ''' <summary>
    ''' 友情链接
    ''' </summary>
    Private Function Link() As String
        Dim Temp As String
        Dim LinkList As DataRow()
        Dim I As Integer
        Dim TemplateStr As String
        TemplateStr = BBS.Template.ReadTemplate("友情链接")
        ' The link list is cached under "Link". The reload settings are assigned before the
        ' IsEmpty check. On a miss, the list is loaded from BBS.Link(1) and stored back into the
        ' cache.
        BBS.Cache.Name = "Link"
        BBS.Cache.Reloadtime = 2000
        BBS.Cache.ReloadTimeType = "m"
        If Not BBS.Cache.IsEmpty() Then
            LinkList = BBS.Cache.Value
        Else
            LinkList = BBS.Link(1)
            BBS.Cache.Value = LinkList
        End If
        ' Link row columns: Item(0) site name, Item(1) URL, Item(2) 88x31 logo, Item(3)
        ' description. All four are HTML-encoded, and vbCrLf splits the tooltip into two lines.
        If LinkList.Length > 0 Then
            For I = 0 To LinkList.Length - 1
                Temp &= "<a href=""" & Server.HtmlEncode(LinkList(I).Item(1)) & """ target=""_blank""><img height=31 src=""" & Server.HtmlEncode(LinkList(I).Item(2)) & """ width=88 border=0 Title='网站:" & Server.HtmlEncode(LinkList(I).Item(0)) & vbCrLf & "说明:" & Server.HtmlEncode(LinkList(I).Item(3)) & "'></a>&nbsp;"
            Next
        End If
        ' If there are no links, Temp is still Nothing, and the placeholder is replaced with empty
        ' text.
        TemplateStr = Replace(TemplateStr, "{链接内容}", Temp)
        Return TemplateStr
    End Function
End Class
End Namespace
