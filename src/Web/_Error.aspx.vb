Imports System
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ObvoTor.Forum.Model

Namespace Web
''' <summary>
''' Shows the message for the numeric ErrNum query value, placed between the forum head and footer.
''' The numbers match the codes other pages pass to GoToErr.
''' </summary>
Public Class _Error
    Inherits System.Web.UI.Page

    Dim BBS As New Components.Publics
    Public HTML As String


#Region "Web 窗体设计器生成的代码"
    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置使用代码以初始化页
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Page_Load sets these page-level fields and ErrBody reads ErrMsg.
    ''' </summary>
    Dim Temp As String
    Dim ErrMsg As String
    Dim ErrNum As Integer
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置使用代码以初始化页面
        Temp = Request.QueryString("ErrNum")
        ' An ErrNum that is missing or not numeric becomes 1, the "bad address-bar parameter"
        ' message. A numeric value outside the Integer range makes the assignment throw.
        If Text.IsNumeric(Temp) Then
            ErrNum = CLng(Temp)
        Else
            ErrNum = 1
        End If

        ' Codes 1 to 70 each map to a fixed message; any other number, such as 0, a negative or
        ' 71, gets the generic "contact the administrator" text. For example, ErrNum=38 shows the
        ' failed password-answer message raised by GetPass.
        Select Case ErrNum
            Case 1
                ErrMsg = "错误的地址栏参数，请不要手动去更改地址栏参数。"
            Case 2
                ErrMsg = "请您填写好登陆时的用户名与密码。"
            Case 3
                ErrMsg = "您的用户名并不存在，或者您的密码错误，或者您的帐号已被管理员锁定，再次尝试用取回密码功能。"
            Case 4
                ErrMsg = "您所提交的数据来论坛自外部，请不要从论坛外部提交数据，谢谢合作！"
            Case 5
                ErrMsg = "请求失败，很可能是此主题/帖子已被社区管理人员删除。"
            Case 6
                ErrMsg = "请求失败，很可能是您不具备查看此贴的权限。"
            Case 7
                ErrMsg = "请求失败，很可能是您不具备查看精华贴的权限。"
            Case 8
                ErrMsg = "真是不好意思！您是不是进错了！"
            Case 9
                ErrMsg = "必须登录论坛后才能进行操作！请登录！"
            Case 10
                ErrMsg = "请求失败，您所请求的版块不存在！"
            Case 11
                ErrMsg = "请求失败，此论坛已被管理员锁定，不在发表贴子！"
            Case 12
                ErrMsg = "请求失败，很可能您没有权限发表新贴子！"
            Case 13
                ErrMsg = "您提交的数据超出了论坛所限制的最高上限，请修改后再发！"
            Case 14
                ErrMsg = "请填写投票项目！"
            Case 15
                ErrMsg = "请选择投票项目！"
            Case 16
                ErrMsg = "您已经投过票了！"
            Case 17
                ErrMsg = "请求失败，您没有权限参与投票！"
            Case 18
                ErrMsg = "请求失败，您回复的贴子已被删除！"
            Case 19
                ErrMsg = "请求失败，您回复的贴子已被锁定！"
            Case 20
                ErrMsg = "请求失败，此版块已被设成不能回复自己发表的主题！"
            Case 21
                ErrMsg = "请求失败,您没有权限回复别人发表的主题！"
            Case 22
                ErrMsg = "请求失败,此论坛已被锁定，不能编辑贴子！"
            Case 23
                ErrMsg = "请求失败,您没有权限编辑此贴子！"
            Case 24
                ErrMsg = "没有找到您编辑的贴子，或已被删除！"
            Case 25
                ErrMsg = "请求失败，您所编辑的贴子已被锁定！"
            Case 26
                ErrMsg = "请填写必要内容，如标题，内容等！"
            Case 27
                ErrMsg = "请求失败，您没有权限！"
            Case 28
                ErrMsg = "请不要使用非法字符，(只能使用大小写英文字符、阿拉伯数字、简/繁体中文字符以及下划线_)！"
            Case 29
                ErrMsg = "用户名必须小于14个字符(7个汉字)！"
            Case 30
                ErrMsg = "请填写正确、有效的EMail地址！"
            Case 31
                ErrMsg = "您两次输入的密码不相同！"
            Case 32
                ErrMsg = "您设置的头像显示尺寸超出论坛限制！"
            Case 33
                ErrMsg = "您填写的网络地址头像实际尺寸超出论坛限制,而您没有填写自定义头像显示尺寸,请返回填写！"
            Case 34
                ErrMsg = "您填写的网络地址头像格式超出论坛限制或目标文件并不存在！"
            Case 35
                ErrMsg = "注册失败，可能是您申请注册的这个昵称已经被另一个用户使用了！"
            Case 36
                ErrMsg = "此用户名不存在，或已被管理员删除！"
            Case 37
                ErrMsg = "请求失败，您的用户密码不对！"
            Case 38
                ErrMsg = "请求失败，您的密码答案验证不通过！"
            Case 39
                ErrMsg = "没有这条短信息！"
            Case 40
                ErrMsg = "请填写必要内容！短信标题，短信内容，短信接收者。"
            Case 41
                ErrMsg = "短信标题最多只能50个字符(25个汉字)！"
            Case 42
                ErrMsg = "短信内容最多只能300个字符(150个汉字)！"
            Case 43
                ErrMsg = "您一次发送短信的用户总已超出论坛设定的范围！"
            Case 44
                ErrMsg = "用户不存在，如有疑问，请联系社区管理员！"
            Case 45
                ErrMsg = "不能对您自己进行此操作！"
            Case 46
                ErrMsg = "用户已经存在于列表中！"
            Case 47
                ErrMsg = "请输入搜索关键字！"
            Case 48
                ErrMsg = "您没有在本论坛上传文件的权限"
            Case 49
                ErrMsg = "请求失败，您没有权限进入本版块！"
            Case 50
                ErrMsg = "请求失败，您发表的文章数不足，不能进入本版块！"
            Case 51
                ErrMsg = "请求失败，您积分不足，所以不能进入本版块！"
            Case 52
                ErrMsg = "请求失败，您金钱不足，不能进入本版块！"
            Case 53
                ErrMsg = "请求失败，您魅力不足，所以不能进入本版块"
            Case 54
                ErrMsg = "请求失败，您登陆次数不足，所以不能进入本版块！"
            Case 55
                ErrMsg = "请求失败，您精华文章数不足，不能进入本版块！"
            Case 56
                ErrMsg = "请求失败，您被删的文章数超过本版块设定的数目，不能进入本版块！"
            Case 57
                ErrMsg = "请求失败，您注册的时间没达到本版块设定的时间，不能进入本版块！"
            Case 58
                ErrMsg = "不能对同一版块执行转移操作，请选择其他版块！"
            Case 59
                ErrMsg = "请填写必要内容，如密码、问题、问题答案等！"
            Case 60
                ErrMsg = "本论坛为认证论坛，请登录并确认您的用户名已经得到管理员的认证后进入。"
            Case 61
                ErrMsg = "请把必填选项,填写完毕！谢谢合作！"
            Case 62
                ErrMsg = "请填写操作原因！谢谢合作！"
            Case 63
                ErrMsg = "请不要对同一贴子进行重复操作！谢谢合作！"
            Case 64
                ErrMsg = "请先取消固顶操作！"
            Case 65
                ErrMsg = "请先取消总固顶操作！"
            Case 66
                ErrMsg = "不能将贴子转移到分区上！"
            Case 67
                ErrMsg = "为了节省空间,请不要重复收藏同一贴子！"
            Case 68
                ErrMsg = "请输入验证码！"
            Case 69
                ErrMsg = "您输入验证码错误！"
            Case 70
                ErrMsg = "请选择要操作的信息！"

            Case Else
                ErrMsg = "错误，请与管理员联系。"
        End Select


        ' The same BoardID/Stats/Nav setup as the other pages, done after ErrMsg is chosen.
        BBS.BoardID = 0
        BBS.Stats = "错误提示"
        BBS.Nav()

        HTML = BBS.Head

        HTML += ErrBody()

        HTML += BBS.Footer
        BBS.Dispose()
        BBS = Nothing
    End Sub

    Private Function ErrBody() As String
        Dim Temp As String
        Dim Back As String
        ' The appended link takes the user back one step in browser history, which is the page
        ' that raised the error.
        Back = "<br><br><a href='javascript:history.back(-1)'>返回上一页</a>"
        BBS.Template.PageName = "Main"
        Temp = BBS.Template.ReadTemplate("提示信息")
        Temp = Replace(Temp, "{论坛名称}", BBS.BBSName)
        Temp = Replace(Temp, "{页面名称}", BBS.Stats)
        ' The message and the back link are inserted together into the generic Main prompt frame.
        Temp = Replace(Temp, "{提示内容}", ErrMsg + Back)
        Return Temp
    End Function
End Class
End Namespace
