Namespace Web
Public Class UserInfo
    Inherits System.Web.UI.Page

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此方法调用。
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' This is the helper for the whole request. Its BoardID and Stats are set before Nav and Head
    ''' run, and it is disposed at the end of Page_Load.
    ''' </summary>
    Private BBS As New Components.Publics

    ''' <summary>
    ''' This field holds the assembled page text: the head, the user block built by UserInfor, then
    ''' the footer.
    ''' </summary>
    Public HTML As String

    ''' <summary>
    ''' Stats is set before Nav and Head and is read again by UserInfor for the page-name
    ''' placeholder. Dispose runs only after Footer has been appended.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        BBS.BoardID = 0
        BBS.Stats = "查看用户信息"
        BBS.Nav()
        HTML = BBS.Head()
        HTML = HTML & UserInfor()
        HTML = HTML & BBS.Footer()
        BBS.Dispose()
    End Sub

    Private Function UserInfor() As String
        ' The checks run in order: no found user gives error 9, an empty UserName gives error 1,
        ' and no matching row gives error 36.
        If Not BBS.FoundUser Then BBS.GoToErr(9)
        Dim UserName As String = Model.Text.CheckStr(Request.QueryString("UserName"))
        If UserName = "" Then BBS.GoToErr(1)
        Dim Site, Birthday, Sex, HomePage As String
        Dim MSN As String
        Dim ICQ, Email, OICQ, Face, UserClass As String
        Dim Logins, Topics, Jinghua, Replies, Deleted As Integer

        Dim RegDate, LastDate As Date
        Dim UserPoint, UserMoney, Number As Integer
        Dim Content As String


        BBS.Template.PageName = "UserInfo"
        Content = BBS.Template.ReadTemplate("用户信息")
        ' Fields are read from the first row by position 0 to 19, so the column order of
        ' BBS.UserInfo's result must match these indexes. The assignments to Integer and Date
        ' variables rely on implicit conversion.
        Dim oReader() As DataRow = BBS.UserInfo(UserName)
        If oReader.Length = 0 Then BBS.GoToErr(36)
        Site = oReader(0)(0)
        Sex = oReader(0)(1)
        Birthday = oReader(0)(2)
        Email = oReader(0)(3)
        OICQ = oReader(0)(4)
        MSN = oReader(0)(5)
        HomePage = oReader(0)(6)
        RegDate = oReader(0)(7)
        LastDate = oReader(0)(8)
        Logins = oReader(0)(9)
        Replies = oReader(0)(10)
        Topics = oReader(0)(11)
        Deleted = oReader(0)(12)
        Jinghua = oReader(0)(13)
        '用户头衔
        UserClass = oReader(0)(14)
        UserPoint = oReader(0)(15)
        Number = oReader(0)(16)
        UserMoney = oReader(0)(17)
        Face = oReader(0)(18)
        ICQ = oReader(0)(19)

        ' Each {…} token in the template is swapped for its value. Numbers and dates become
        ' strings through Replace's implicit conversion.
        Content = Replace(Content, "{论坛名称}", BBS.BBSName)
        Content = Replace(Content, "{页面名称}", BBS.Stats)
        Content = Replace(Content, "{用户名}", UserName)
        Content = Replace(Content, "{注册日期}", RegDate)
        Content = Replace(Content, "{上次访问}", LastDate)
        Content = Replace(Content, "{登陆次数}", Logins)
        Content = Replace(Content, "{等级}", UserClass)
        Content = Replace(Content, "{积分}", UserPoint)
        Content = Replace(Content, "{金钱}", UserMoney)
        Content = Replace(Content, "{主题}", Topics)
        Content = Replace(Content, "{帖子}", Replies)
        Content = Replace(Content, "{精华帖}", Jinghua)
        Content = Replace(Content, "{被删帖数}", Deleted)
        ' Posts per day is Replies divided by the whole days since registration, with a floor of
        ' 1. For example, 150 replies over 60 days gives 2.50, and a user who registered today is
        ' divided by 1 instead of 0.
        Content = Replace(Content, "{平均每日发帖}", FormatNumber(Replies / Math.Max(1, DateDiff("d", RegDate, Now())), 2))

        Content = Replace(Content, "{性别}", Sex)
        Content = Replace(Content, "{来自}", Site)
        Content = Replace(Content, "{生日}", Birthday)
        Content = Replace(Content, "{头像}", Face)
        Content = Replace(Content, "{主页}", HomePage)
        Content = Replace(Content, "{QQ}", OICQ)
        Content = Replace(Content, "{MSN}", MSN)
        Content = Replace(Content, "{Email}", Email)
        Content = Replace(Content, "{ICQ}", ICQ)
        Return Content
    End Function

End Class

End Namespace
