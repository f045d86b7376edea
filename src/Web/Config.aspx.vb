Namespace Web

    ''' <summary>
    ''' Builds the member control panel page from the Config template, filled with the logged-in
    ''' member's statistics and two recent-item lists.
    ''' </summary>
    Public Class Config
        Inherits System.Web.UI.Page

        ' 所有的操作在这定义。
        Dim BBS As New ObvoTor.Forum.Components.Publics

#Region "Html"
        Public HTML As String

#End Region
        '-----------------------------------------------------------------------------
        ' 模块名：页面加载
        ' 功能： 页面加载时的操作.  
        ' 参数：无
        ' 返回: 解释信息
        ' 错误：无
        ' 日期: 2005-1-22
        '-----------------------------------------------------------------------------

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' 在此处放置用于呈现页面的用户代码
            BBS.BoardID = 0
            ' BoardID is forced to 0, so this page is not tied to any board. Stats and Action feed
            ' the header's page and action names.
            BBS.Stats = "控制面板"
            BBS.Action = "控制面板首页"
            BBS.Nav()
            HTML = BBS.Head
            ' The order matters for templates: ConfigTop leaves PageName at Config, ConfigContent
            ' sets it again, and ConfigButtom relies on it still being Config.
            HTML += ConfigTop()
            HTML += ConfigContent()
            HTML += ConfigButtom()
            HTML += BBS.Footer
            BBS.Dispose()
            BBS = Nothing
        End Sub

        '-----------------------------------------------------------------------------
        ' 模块名：显示控制面板的头部
        ' 功能： 显示控制面板的头部.  
        ' 参数：无
        ' 返回: 解释信息
        ' 错误：无
        ' 日期: 2005-1-22
        '-----------------------------------------------------------------------------
        ' 使用示例
        ' Response.Write  ConfigTop()
        '-----------------------------------------------------------------------------
        Private Function ConfigTop() As String
            ' A visitor who is not logged in gets error code 9.
            If BBS.FoundUser = False Then
                BBS.GoToErr(9)
            End If
            Dim NavBar As String
            Dim Key As String
            ' The navigation bar is read from the Main template, then PageName is switched back to
            ' Config for the header and the sections read after it.
            BBS.Template.PageName = "Main"
            NavBar = BBS.Template.ReadTemplate("控制面版导航")
            BBS.Template.PageName = "Config"
            Key = BBS.Template.ReadTemplate("控制面版头部")
            Key = Replace(Key, "{论坛名称}", BBS.BBSName)
            Key = Replace(Key, "{页面名称}", BBS.Stats)
            Key = Replace(Key, "{动作名称}", BBS.Action)
            Key = Replace(Key, "{控制面版导航}", NavBar)
            Return key
        End Function

        Private Function ConfigButtom() As String
            Return BBS.Template.ReadTemplate("控制面版底部")
        End Function
        Private Function ConfigContent() As String
            BBS.Template.PageName = "Config"
            Dim key As String
            key = BBS.Template.ReadTemplate("控制面版内容")
            key = Replace(key, "{用户名}", BBS.MemberName)
            key = Replace(key, "{用户积分}", BBS.MyPoints)
            key = Replace(key, "{论坛等级}", BBS.MyGradeName)
            key = Replace(key, "{金钱}", BBS.MyMoneys)
            key = Replace(key, "{主题}", BBS.MyTopicNum)
            key = Replace(key, "{贴子}", BBS.MyPostNum)
            key = Replace(key, "{精华帖}", BBS.MyDigestNum)
            key = Replace(key, "{被删帖数}", BBS.MyDeletedNum)
            key = Replace(key, "{注册日期}", BBS.MyRegistTime)
            key = Replace(key, "{登陆次数}", BBS.MyLoginTimes)
            key = Replace(key, "{魅力}", BBS.MyCharm)
            ' TopMsg and TopTitle each query ConfigData by member name and return the concatenated
            ' rows.
            key = Replace(key, "{最近五条短信}", TopMsg)
            key = Replace(key, "{最近发表的文章}", TopTitle)
            Return key
        End Function

        Private Function TopMsg() As String
            Dim i As Integer
            Dim mStr As String
            Dim Temp As String = BBS.Template.ReadTemplate("最近五条短信")
            Dim Rs() As DataRow
            ' Mode 0 returns messages: column 0 ID, 1 sender, 2 title, 3 time. Only the title is
            ' HTML-encoded. When there are no rows, the loop is skipped and the function returns
            ' its default value.
            Rs = BBS.ConfigData(BBS.MemberName, 0)
            If Rs.Length > 0 Then
                For i = 0 To Rs.Length - 1
                    mStr = Replace(Temp, "{标题}", Server.HtmlEncode(CStr(Rs(i)(2))))
                    mStr = Replace(mStr, "{来自}", Rs(i)(1))
                    mStr = Replace(mStr, "{时间}", Rs(i)(3))
                    mStr = Replace(mStr, "{短信ID}", Rs(i)(0))
                    TopMsg = TopMsg & mStr
                Next
            End If
        End Function
        Private Function TopTitle() As String
            Dim i As Integer
            Dim mStr As String
            Dim Temp As String = BBS.Template.ReadTemplate("最近发表的文章")
            Dim Rs() As DataRow
            ' Mode 1 returns the member's topics: column 0 topic ID, 1 board ID, 2 title
            ' (encoded), 3 replies, 4 last poster, 5 post time.
            Rs = BBS.ConfigData(BBS.MemberName, 1)
            If Rs.Length > 0 Then
                For i = 0 To Rs.Length - 1
                    mStr = Replace(Temp, "{标题}", Server.HtmlEncode(CStr(Rs(i)(2))))
                    mStr = Replace(mStr, "{版块ID}", Rs(i)(1))
                    mStr = Replace(mStr, "{贴子ID}", Rs(i)(0))
                    mStr = Replace(mStr, "{回复}", Rs(i)(3))
                    mStr = Replace(mStr, "{最后发表}", Rs(i)(4))
                    mStr = Replace(mStr, "{发表时间}", Rs(i)(5))
                    TopTitle = TopTitle & mStr
                Next
            End If
        End Function
#Region " Web 窗体设计器生成的代码 "

        '该调用是 Web 窗体设计器所必需的。
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        '注意: 以下占位符声明是 Web 窗体设计器所必需的。
        Private designerPlaceholderDeclaration As System.Object

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            '不要使用代码编辑器修改此方法。
            '请使用 Web 窗体设计器修改此方法。
            InitializeComponent()
        End Sub

#End Region
    End Class

End Namespace
