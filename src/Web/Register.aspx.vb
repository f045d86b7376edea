Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports ObvoTor.Forum.Components.SqlDmo
Imports ObvoTor.Forum.Model
Namespace Web
Public Class Register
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
    Dim BBS As New Forum.Components.Publics
    Public HTML As String
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim Pub As New Pubsql
        ' A site_regclose value of 0 means registration is closed. An alert script redirects to
        ' Index.aspx and Response.End stops before any forum markup is built.
        If Pub.GetSiteInfo("site_regclose") = 0 Then
            Response.Write("<script>alert('非常抱歉！网站暂停用户注册，请请您的关注！');location.href='Index.aspx'</script>")
            Response.End()
        End If

        ' Registration belongs to no board, so BoardID is 0. Stats is reused later as the page
        ' name in both templates.
        BBS.BoardID = 0
        '判断论坛是否关闭
        BBS.Stats = "注册用户"
        BBS.Nav()
        HTML = BBS.Head()
        HTML = HTML & IsPost()
        HTML = HTML & BBS.Footer()
        BBS.Dispose()
    End Sub
    '判断注册
    Private Function IsPost() As String
        ' Only Action=Save in the query string processes the posted form. Any other value shows
        ' the blank registration form.
        If Request.QueryString("Action") = "Save" Then
            IsPost = SaveReg()
        Else
            IsPost = Reg()
        End If
    End Function
    '保存注册
    Private Function SaveReg() As String
        Dim objMD5 As New MD5
        ' The hash length is set once here, before both HEXMD5 calls below.
        objMD5.Length = 32
        Dim Face As String = Request.Form("UserFace")
        Dim Width As Integer                '头像宽度
        Dim Height As Integer                '头像高度
        Dim NewUserID As Integer
        '判断用户头像
        If Face <> "" Then
            If Request.Form("width") = "" Or Request.Form("height") = "" Then
                BBS.GoToErr(33)    '上传头像宽度参数错误
            ElseIf Text.IsNumeric(Request.Form("width")) = False Or Text.IsNumeric(Request.Form("height")) = False Then
                BBS.GoToErr(33)
            ElseIf CInt(Request.Form("width")) > 120 Or CInt(Request.Form("width")) < 1 Or CInt(Request.Form("height")) > 120 Or CInt(Request.Form("height")) < 1 Then
                BBS.GoToErr(33)
            Else
                If UCase(Microsoft.VisualBasic.Left(Face, 11)) <> "IMAGES/FACE" Then
                    If UCase(Microsoft.VisualBasic.Left(Face, 7)) <> "HTTP://" Then
                        BBS.GoToErr(34)
                    End If
                End If
            End If
        Else
            ' A stock face chosen from the "face" field skips all dimension and path checks.
            Face = Request.Form("face")
        End If
        ' Width and Height are read for both branches. Request.Form lookups ignore case, so these
        ' are the same fields checked above.
        Width = CInt(Request.Form("Width"))
        Height = CInt(Request.Form("Height"))
        '头像部分完毕
        Dim UserName As String              '用户名
        Dim Birthday As String              '生日
        Dim Password As String              '密码
        Dim ChkPassword As String           '密码确认
        Dim Email As String                 '用户Email
        Dim Question As String              '提示问题
        Dim Answer As String                '问题的答案
        Dim HomePage As String              '用户主页
        Dim OICQ As String                  'OICQ
        Dim ICQ As String
        Dim MSN As String
        Dim From As String                  '来自于
        Dim Sign As String                  '用户签名

        ' Every text value goes through Text.CheckStr before it is validated or saved.
        Face = Text.CheckStr(Face)

        UserName = Text.CheckStr(Request.Form("UserName"))   '用户名
        Password = Text.CheckStr(Request.Form("Password"))   '密码
        ChkPassword = Text.CheckStr(Request.Form("ChkPassword")) '密码确认
        Email = Text.CheckStr(Request.Form("Email"))         'Email地址
        Question = Text.CheckStr(Request.Form("Question"))   '提示问题
        Answer = Text.CheckStr(Request.Form("Answer"))       '提示问题答案
        Dim Sex As String = Text.CheckStr(Request.Form("Sex")) '性别
        Dim Year As String = Text.CheckStr(Request.Form("Year"))  '年
        Dim Month As String = Text.CheckStr(Request.Form("Month")) '月
        Dim Day As String = Text.CheckStr(Request.Form("Day"))   '日
        From = Text.CheckStr(Request.Form("From"))           '地址
        HomePage = Text.CheckStr(Request.Form("Homepage"))   '主页
        OICQ = Text.CheckStr(Request.Form("OICQ"))           'OICQ
        ICQ = Text.CheckStr(Request.Form("ICQ"))           'ICQ
        MSN = Text.CheckStr(Request.Form("MSN"))             'MSN
        Sign = Text.CheckStr(Request.Form("Sign"))           '签名
        ' The birthday is joined as Year-Month-Day, for example 1990-5-3, without checking that it
        ' is a real date.
        Birthday = Year & "-" & Month & "-" & Day            '生日
        If Text.Length(UserName) > 12 Then
            BBS.GoToErr(29)      '用户名超过12字节
        End If
        If Not BBS.ChkPost() Then                '检查是否非法提交的表单
            BBS.GoToErr(4)               '无法确定的表单来源
        End If
        If CheckID(UserName) = False Then
            BBS.GoToErr(28)    '你注册的用户名包含不合法字符串,请返回检查一遍
        End If
        ' Username, password, question and answer are required. Email is validated separately and
        ' the remaining fields are optional.
        If UserName = "" Or Password = "" Or Answer = "" Or Question = "" Then
            BBS.GoToErr(61)
        End If
        If LCase(Microsoft.VisualBasic.Left(HomePage, 7)) <> "http://" And LCase(Microsoft.VisualBasic.Left(HomePage, 8)) <> "https://" And HomePage <> "" Then
            HomePage = "http://" & HomePage
        End If
        If IsValidEmail(Email) = False Then
            BBS.GoToErr(30)   'Email不合法
        End If
        ' The password is hashed only after it matches its confirmation. The hashed value is what
        ' goes to SaveRegister and into the cookie.
        If Password <> ChkPassword Then
            BBS.GoToErr(31)         '两次密码输入不一样
        Else
            Password = objMD5.HEXMD5(Password)      '用户密碼MD5加密
        End If
        Answer = objMD5.HEXMD5(Answer)       '问题答案MD5加密
        Dim rst() As DataRow
        rst = BBS.SaveRegister(UserName, Password, Sex, Email, Question, Answer, BBS.UserIP, HomePage, OICQ, MSN, ICQ, From, Sign, Birthday, Face, Width, Height, 0)
        ' The first row from SaveRegister reports failure as -1 in Item(0). On success, Item(1)
        ' holds the new user ID and the SysConfig cache entry is dropped.
        If rst(0).Item(0) = -1 Then       '注册失败
            BBS.GoToErr(35)
        Else
            NewUserID = rst(0).Item(1)
            '注册成功
            BBS.Cache.DelCache("SysConfig")
        End If
        Dim cookie As HttpCookie       '声明cookie
        ' The new member is logged in straight away through the forum cookie, with ClassID fixed
        ' at 4 and the hashed password. The SysOnline cache entry is cleared afterwards.
        cookie = New HttpCookie(BBS.CookiesName)
        cookie.Item("UserID") = NewUserID
        cookie.Item("ClassID") = 4       '用户权限
        cookie.Item("UserName") = UserName
        cookie.Item("Password") = Password
        Call Response.Cookies.Add(cookie)
        Response.Cookies("IsHidden").Value = 2
        BBS.Cache.DelCache("SysOnline")
        '发送系统消息
        Dim Pub As New Pubsql
        ' The welcome message to the new user ID inserts the Webname site setting three times.
        Pub.SendSiteMessage(NewUserID, 1, "欢迎您加入" & Pub.GetSiteInfo("Webname") & "！", "欢迎您加入" & Pub.GetSiteInfo("Webname") & "论坛，同时您可以使用此用户登陆" & Pub.GetSiteInfo("Webname") & "进行游戏！<BR><BR>我们将竭尽全力为您提供更好更周到的服务！^_^")

        ' ReadTemplate draws from the current PageName. The Register success text is therefore
        ' read first and then embedded in the Main page's prompt template.
        BBS.Template.PageName = "Register"
        Dim TStr As String = BBS.Template.ReadTemplate("注册成功信息")
        TStr = Replace(TStr, "{用户名}", UserName)

        BBS.Template.PageName = "Main"
        Dim QueryStr As String = BBS.Template.ReadTemplate("提示信息")
        QueryStr = Replace(QueryStr, "{论坛名称}", BBS.BBSName)
        QueryStr = Replace(QueryStr, "{页面名称}", BBS.Stats)
        QueryStr = Replace(QueryStr, "{提示内容}", TStr)
        Return QueryStr
    End Function
    Private Function Reg() As String
        BBS.Template.PageName = "Register"
        Dim TStr As String = BBS.Template.ReadTemplate("用户注册")
        TStr = Replace(TStr, "{论坛名称}", BBS.BBSName)
        TStr = Replace(TStr, "{页面名称}", BBS.Stats)
        Return TStr
    End Function
    ''' <summary>
    ''' CheckID rejects several kinds of name. These are the exact reserved name, any pipe-separated
    ''' BadReName entry found as a case-insensitive substring, any character with code 1 to 47, and
    ''' &lt; or &gt;. It also rejects any character whose Asc value exceeds 126. For example, Tom_1
    ''' passes, while "Tom Lee" fails on the space (code 32).
    ''' </summary>
    Private Function CheckID(ByVal idstr As String) As Boolean
        Dim AryBadStr() As String
        Dim BadStr As String
        Dim i
        Dim BadReName As String
        BadReName = System.Configuration.ConfigurationSettings.AppSettings("BadReName")
        If idstr = "系统公告" Then
            CheckID = False
            Exit Function
        End If
        '过滤敏感字符
        If BadReName <> "" Then
            AryBadStr = Split(UCase(BadReName), "|")
            For Each BadStr In AryBadStr
                If InStr(UCase(idstr), BadStr) <> 0 Then
                    CheckID = False
                    Exit Function
                End If
            Next
        End If
        '过滤特殊字符
        For i = 1 To 47
            ' The < and > tests do not depend on i, so they are simply repeated on every pass of
            ' the loop.
            If InStr(idstr, Chr(i)) Or idstr = Chr(i) Or InStr(idstr, "<") Or InStr(idstr, ">") Then
                CheckID = False
                Exit Function
            End If
        Next
        For i = 1 To Len(idstr)
            If Asc(Mid(idstr, i, 1)) > 126 Then
                CheckID = False
                Exit Function
            End If
        Next
        CheckID = True
    End Function
    ''' <summary>
    ''' IsValidEmail requires exactly one @ with non-empty sides. Both sides may contain only
    ''' letters, digits, _, - and dots, and neither side may start or end with a dot. The domain
    ''' must contain a dot, its final label must be at least 2 characters long, and no ".." may
    ''' appear anywhere.
    ''' </summary>
    Private Function IsValidEmail(ByVal email) As Boolean
        Dim names, name, i, c
        IsValidEmail = True
        names = Split(email, "@")
        If UBound(names) <> 1 Then
            IsValidEmail = False
            Exit Function
        End If
        For Each name In names
            If Len(name) <= 0 Then
                IsValidEmail = False
                Exit Function
            End If
            For i = 1 To Len(name)
                c = LCase(Mid(name, i, 1))
                If InStr("abcdefghijklmnopqrstuvwxyz_-.", c) <= 0 And Not IsNumeric(c) Then
                    IsValidEmail = False
                    Exit Function
                End If
            Next
            If Left(name, 1) = "." Or Right(name, 1) = "." Then
                IsValidEmail = False
                Exit Function
            End If
        Next
        If InStr(names(1), ".") <= 0 Then
            IsValidEmail = False
            Exit Function
        End If
        i = Len(names(1)) - InStrRev(names(1), ".")
        If i < 2 Then
            IsValidEmail = False
            Exit Function
        End If
        If InStr(email, "..") > 0 Then
            IsValidEmail = False
        End If
    End Function
End Class
End Namespace
