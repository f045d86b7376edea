Namespace Web
Public Class Online
    Inherits System.Web.UI.Page
    '在论坛上面显示在线的网友
    '在线的ID格式是:UserName$Action$ShowName$BoardID$Stats$ActionURL$UserGroupID$UserIP$
    '其中,UserName$ShowName以及${UserIP}最后会作HTMLEncode处理
    Private designerPlaceholderDeclaration As System.Object
    ''' <summary>
    ''' One Publics instance serves the whole request and is disposed and cleared at the end of
    ''' Page_Load.
    ''' </summary>
    Dim BBS As New ObvoTor.Forum.Components.Publics
    Public HTML As String

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 该方法调用是 Web 窗体设计器所必需的
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '在此处放置初始化页的用户代码
        BBS.Stats = "查看在线用户"
        BBS.Nav()
        HTML = Make()
        BBS.Dispose()
        BBS = Nothing
    End Sub
    '读取在线用户数据
    Private Function ReadOnlineData() As String
        Dim i, j, FirstUserID, PageCount, PageSize, OnlineCount As Integer
        Dim OnlineRows() As System.Data.DataRow
        Dim HTMLCode, jss, WHERESTR As String
        Dim TempUserOnlineList As String = ""
        Dim PageNow As Integer
        '读取在线会员参数
        If ObvoTor.Forum.Model.Text.IsNumeric(Request.QueryString("Page")) Then PageNow = CLng(Request.QueryString("Page")) Else PageNow = 1
        If BBS.BoardID > 0 Then WHERESTR = "BoardID=" & BBS.BoardID Else WHERESTR = ""
        '一页显示30个
        PageSize = 30
        '获取显示在线统计数目
        OnlineCount = BBS.OnlineDataCount(BBS.BoardID)

        '检测是否破会员新高
        '获取实际时间顺序表
        OnlineRows = BBS.OnlineData(BBS.BoardID, PageNow, PageSize, 0)
        ' When the current count exceeds the stored maximum, the new peak is saved and the
        ' SysConfig cache entry is dropped so that it is read again.
        If BBS.MaxOnline < OnlineCount Then
            BBS.Update_SysConfig_MaxOnlineData(OnlineCount)

            '重新读缓存
            BBS.Cache.DelCache("SysConfig")
        End If
        '如果是本版面在线用户，则清空本版面的缓存
        If BBS.BoardID <> 0 Then
            ' The board-specific and site-wide online caches are cleared on every call of this
            ' function.
            BBS.Cache.DelCache("BoardOnline_" & BBS.BoardID)
        End If
        '清空在线统计的缓存
        BBS.Cache.DelCache("OnlineCount")
        BBS.Cache.DelCache("SysOnline")
        If OnlineCount > 0 And OnlineRows.Length > 0 Then
            ' Each row is flattened into its first eight columns, each followed by "^&%&", and
            ' each row is closed with "%#!&". Two rows therefore give sixteen field separators and
            ' two row terminators.
            For i = 0 To OnlineRows.Length - 1
                For j = 0 To 7
                    TempUserOnlineList = TempUserOnlineList & OnlineRows(i)(j) & "^&%&"
                Next
                TempUserOnlineList = TempUserOnlineList & "%#!&"
            Next
        End If
        '获取总页数
        If OnlineCount Mod PageSize = 0 Then PageCount = OnlineCount \ PageSize Else PageCount = OnlineCount \ PageSize + 1
        If PageCount < 1 Then PageCount = 1

        '生成JavaScript代码
        '进行JS处理
        TempUserOnlineList = ObvoTor.Forum.Model.Text.HTMLEnCode(TempUserOnlineList)
        ' The list is HTML-encoded first. Backslashes are doubled before quotes are escaped, so
        ' the added backslashes are not doubled again. CRLF becomes \n and stray CRs are dropped,
        ' so the string fits inside the single quotes of showonlist().
        TempUserOnlineList = Replace(Replace(Replace(Replace(TempUserOnlineList & "", "\", "\\"), "'", "\'"), vbCrLf, "\n"), vbCr, "")

        '开始生成一般的JS代码
        HTMLCode = "nowbodarid=" & BBS.BoardID & ";" & vbCrLf
        HTMLCode = HTMLCode & "myid='" & BBS.CookiesID & "';" & vbCrLf
        HTMLCode = HTMLCode & "Count=" & OnlineCount & ";" & vbCrLf
        HTMLCode = HTMLCode & "pageCount=" & PageCount & ";" & vbCrLf
        HTMLCode = HTMLCode & "PageSize=" & PageSize & ";" & vbCrLf
        HTMLCode = HTMLCode & "page=" & PageNow & ";" & vbCrLf
        HTMLCode = HTMLCode & "showonlist('" & TempUserOnlineList & "');" & vbCrLf
        ReadOnlineData = HTMLCode
    End Function

    Private Function Make() As String
        Make = ObvoTor.Forum.Model.Text.JavaScript("Online")
        Make = Make & "<script language=""javascript"">" & vbCrLf
        ' Action 3 emits only the data, Action 1 emits reshow and the data, and any other value
        ' emits only reshow for the current board.
        If Request.QueryString("Action") <> "3" Then
            Make = Make & "reshow(" & BBS.BoardID & ");" & vbCrLf
        End If
        If Request.QueryString("Action") = "1" Or Request.QueryString("Action") = "3" Then
            Make = Make & ReadOnlineData() & vbCrLf
        End If
        Make = Make & "</script>"
    End Function

End Class
End Namespace
