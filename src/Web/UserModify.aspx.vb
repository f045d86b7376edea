Imports System.Web

Namespace Web
Public Class UserModify
    Inherits System.Web.UI.Page

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '将用户代码放在此处以初始化页面
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' One Publics instance serves the whole request, and Page_Load disposes it after the page is
    ''' assembled, so every helper below must finish its calls on BBS before then.
    ''' </summary>
    Dim BBS As New ObvoTor.Forum.Components.Publics
    Public HTML As String

    ''' <summary>
    ''' Stats and Action are set before Nav, and Head is read only after Nav. Both body builders
    ''' later put Stats into {页面名称}, so changing this order changes what the header and the body
    ''' show.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        BBS.BoardID = 0
        BBS.Stats = "控制面板"
        BBS.Action = "编辑用户资料"
        BBS.Nav()
        HTML = BBS.Head
        HTML &= PostStr()
        HTML &= BBS.Footer
        BBS.Dispose()

    End Sub
    ''' <summary>
    ''' Only action=save in the query string runs the update; any other value, or none, shows the
    ''' edit form.
    ''' </summary>
    Private Function PostStr() As String
        If (Request.QueryString("action") = "save") Then
            Return SaveUserModify()
        Else
            Return ShowUserModify()
        End If
    End Function

    '修改个人资料--------------
    Private Function SaveUserModify() As String

        ' Reads the posted profile, cleans each text field with CheckStr and most of them with
        ' HTMLEnCode, and checks the post, the required fields, the email and the old password. It
        ' then hashes any new password and answer, writes every field in one BBS.UserModify call
        ' and returns the success page.
        Dim FaceFile As String
        Dim Width As Integer
        Dim Height As Integer
        Dim OICQ As String
        Dim ICQ As String
        Dim MSN As String
        Dim Sign As String
        Dim PasswordQuestion As String
        Dim PasswordAnswer As String
        Dim Sex As String
        Dim YearStr As String
        Dim MonthStr As String
        Dim DayStr As String
        Dim BirthdayStr As String
        Dim From As String
        Dim Homepage As String
        Dim OldPassword As String
        Dim NewPassword As String
        Dim ChKNewPassword As String
        Dim Email As String
        ' These are 0/1 flags passed to BBS.UserModify, telling it whether the question and answer
        ' and whether the password were changed.
        Dim PasswordQuestionModify As Integer
        Dim PasswordAnswerModify As Integer
        PasswordQuestionModify = 0
        PasswordAnswerModify = 0
        Dim md5 As New ObvoTor.Forum.Model.MD5
        ' Length is set before any hashing, and the same md5 object hashes the old password, the
        ' new password and the answer, so all three use this setting.
        md5.Length = 32

        Dim NewPasswordModify As Integer
        NewPasswordModify = 0

        Dim ErrStr As String   '错误信息
        Dim SuccessStr As String '成功信息
        Dim TestStr As String  '运算符

        TestStr = Request.Form("UserFace")
        If TestStr <> "" Then
            If Request.Form("width") = "" Or Request.Form("height") = "" Then
                BBS.GoToErr(33)
            Else
                If Not ObvoTor.Forum.Model.Text.IsNumeric(Request.Form("width")) Or Not ObvoTor.Forum.Model.Text.IsNumeric(Request.Form("height")) Then
                    BBS.GoToErr(33)
                Else
                    If CInt(Request.Form("width")) > 120 Or CInt(Request.Form("width")) < 1 Or CInt(Request.Form("height")) > 120 Or CInt(Request.Form("height")) < 1 Then
                        BBS.GoToErr(33)
                    Else
                        If UCase(Microsoft.VisualBasic.Left(TestStr, 11)) <> "IMAGES/FACE" Then
                            If UCase(Microsoft.VisualBasic.Left(TestStr, 7)) <> "HTTP://" Then
                                BBS.GoToErr(34)
                            End If
                        End If
                    End If
                End If
            End If
        Else
            ' Without a custom avatar, the choice from the face field is used, and none of the
            ' size or path checks above apply to it.
            TestStr = Request.Form("face")
        End If

        FaceFile = ObvoTor.Forum.Model.Text.CheckStr(TestStr)
        FaceFile = ObvoTor.Forum.Model.Text.HTMLEnCode(FaceFile)

        ' Width and Height are read from the form in every case and converted to Integer on
        ' assignment.
        Width = Request.Form("Width")
        Height = Request.Form("Height")
        OldPassword = ObvoTor.Forum.Model.Text.CheckStr(Request.Form("OldPassword"))
        NewPassword = ObvoTor.Forum.Model.Text.CheckStr(Request.Form("Newpassword"))
        ChKNewPassword = ObvoTor.Forum.Model.Text.CheckStr(Request.Form("ChkNewPassword"))
        Email = ObvoTor.Forum.Model.Text.HTMLEnCode(ObvoTor.Forum.Model.Text.CheckStr(Request.Form("Email")))
        PasswordQuestion = ObvoTor.Forum.Model.Text.HTMLEnCode(ObvoTor.Forum.Model.Text.CheckStr(Request.Form("Question")))
        PasswordAnswer = ObvoTor.Forum.Model.Text.CheckStr(Request.Form("Answer"))

        Sex = ObvoTor.Forum.Model.Text.CheckStr(Request.Form("Sex"))
        YearStr = ObvoTor.Forum.Model.Text.CheckStr(Request.Form("Year"))
        MonthStr = ObvoTor.Forum.Model.Text.CheckStr(Request.Form("Month"))
        DayStr = ObvoTor.Forum.Model.Text.CheckStr(Request.Form("Day"))
        From = ObvoTor.Forum.Model.Text.HTMLEnCode(ObvoTor.Forum.Model.Text.CheckStr(Request.Form("From")))
        Homepage = ObvoTor.Forum.Model.Text.CheckStr(Request.Form("Homepage"))
        OICQ = ObvoTor.Forum.Model.Text.HTMLEnCode(ObvoTor.Forum.Model.Text.CheckStr(Request.Form("OICQ")))
        ICQ = ObvoTor.Forum.Model.Text.HTMLEnCode(ObvoTor.Forum.Model.Text.CheckStr(Request.Form("ICQ")))
        MSN = ObvoTor.Forum.Model.Text.HTMLEnCode(ObvoTor.Forum.Model.Text.CheckStr(Request.Form("MSN")))
        Sign = ObvoTor.Forum.Model.Text.HTMLEnCode(ObvoTor.Forum.Model.Text.CheckStr(Request.Form("Sign")))

        ' The date is stored as year, month and day joined by hyphens; for example 1990, 5 and 3
        ' give 1990-5-3. ShowUserModify splits it back on the hyphen.
        BirthdayStr = YearStr & "-" & MonthStr & "-" & DayStr
        Homepage = ObvoTor.Forum.Model.Text.HTMLEnCode(Homepage)
        If Not (LCase(Microsoft.VisualBasic.Left(Homepage, 7)) = "http://" Or LCase(Microsoft.VisualBasic.Left(Homepage, 8)) = "https://" Or Homepage = "") Then
            Homepage = "http://" & Homepage
        End If

        ' A non-numeric OICQ value is blanked rather than rejected.
        If Not ObvoTor.Forum.Model.Text.IsNumeric(OICQ) Then OICQ = ""

        If BBS.ChkPost = False Then
            BBS.GoToErr(4)
        End If

        ' Old password, email and question are required. An empty new password or an empty answer
        ' simply leaves its flag at 0.
        If OldPassword = "" Or Email = "" Or PasswordQuestion = "" Then
            BBS.GoToErr(61)
        End If

        If IsValidEmail(Email) = False Then
            BBS.GoToErr(30)
        End If

        ' The old password is hashed before comparing, so a match needs MemberPass in the same
        ' 32-character hex form; a mismatch reports error 37.
        OldPassword = md5.HEXMD5(OldPassword)

        If OldPassword <> BBS.MemberPass Then
            BBS.GoToErr(37)
        End If

        If NewPassword <> "" Then
            If NewPassword <> ChKNewPassword Then
                BBS.GoToErr(31)
            End If

            ' Hashing comes after the comparison with ChKNewPassword, because the two plain values
            ' are what get compared.
            NewPassword = md5.HEXMD5(NewPassword)

            NewPasswordModify = 1

            '覆盖Cookie
            Dim CookieUserName As New HttpCookie(BBS.CookiesName)
            ' The login cookie is rewritten so that its Password value is the new hash. UserID,
            ' ClassID and UserName are copied from the current member.
            CookieUserName("UserID") = CStr(BBS.MemberID)
            CookieUserName("ClassID") = CStr(BBS.ClassID)
            CookieUserName("UserName") = BBS.MemberName
            CookieUserName("Password") = NewPassword
            Response.Cookies.Add(CookieUserName)

        End If

        ' An empty answer leaves PasswordQuestionModify at 0, so this flag tracks only whether a
        ' new answer was given.
        If PasswordAnswer <> "" Then
            PasswordAnswer = md5.HEXMD5(PasswordAnswer)
            PasswordQuestionModify = 1
        End If

        ' NewPassword and PasswordAnswer are passed as hashes when their flags are 1, and as empty
        ' strings otherwise.
        BBS.UserModify(BBS.MemberName, FaceFile, Width, Height, Email, PasswordQuestion, Sex, From, Homepage, OICQ, ICQ, MSN, Sign, BirthdayStr, PasswordAnswer, NewPassword, PasswordQuestionModify, NewPasswordModify)

        ' PageName must be set before each ReadTemplate. The message text comes from the
        ' UserModify page and is then placed into the Main page's frame of the same name.
        BBS.Template.PageName = "UserModify"
        SuccessStr = BBS.Template.ReadTemplate("提示信息")
        BBS.Template.PageName = "Main"
        TestStr = BBS.Template.ReadTemplate("提示信息")
        TestStr = Replace(TestStr, "{论坛名称}", BBS.BBSName)
        TestStr = Replace(TestStr, "{页面名称}", BBS.Stats)
        TestStr = Replace(TestStr, "{提示内容}", SuccessStr)
        Return TestStr

    End Function
    '----------------------------------
    Private Function ShowUserModify() As String

        ' Columns are read by position, 0 to 12, so this order must match the rows returned by
        ' BBS.UserModify when it is given only a name.
        Dim MemberInfo() As DataRow
        Dim FaceFile As String
        Dim Width As Integer
        Dim Height As Integer
        Dim OICQ As String
        Dim ICQ As String
        Dim MSN As String
        Dim Sign As String
        Dim PasswordQuestion As String
        Dim Sex As String
        Dim BirthdayStr As String
        Dim BirthdayArr() As String
        Dim From As String
        Dim Homepage As String
        Dim Email As String
        Dim NavStr As String
        Dim TestStr As String

        If BBS.FoundUser = False Then
            BBS.GoToErr(9)
        End If

        ' The navigation block is read from Main and the form from UserModify, with PageName
        ' switched between the two reads.
        BBS.Template.PageName = "Main"
        NavStr = BBS.Template.ReadTemplate("控制面版导航")
        BBS.Template.PageName = "UserModify"
        TestStr = BBS.Template.ReadTemplate("个人资料")
        TestStr = Replace(TestStr, "{控制面版导航}", NavStr)
        TestStr = Replace(TestStr, "{论坛名称}", BBS.BBSName)
        TestStr = Replace(TestStr, "{页面名称}", BBS.Stats)
        TestStr = Replace(TestStr, "{动作名称}", BBS.Action)

        MemberInfo = BBS.UserModify(BBS.MemberName)

        If MemberInfo.Length = 0 Then
            BBS.GoToErr(1)
        End If

        ' Each text column maps DBNull to an empty string before it is substituted into the
        ' template.
        OICQ = IIf(IsDBNull(MemberInfo(0)(0)), "", MemberInfo(0)(0))
        Email = IIf(IsDBNull(MemberInfo(0)(1)), "", MemberInfo(0)(1))
        ICQ = IIf(IsDBNull(MemberInfo(0)(2)), "", MemberInfo(0)(2))
        MSN = IIf(IsDBNull(MemberInfo(0)(3)), "", MemberInfo(0)(3))
        PasswordQuestion = IIf(IsDBNull(MemberInfo(0)(4)), "", MemberInfo(0)(4))
        Sex = IIf(IsDBNull(MemberInfo(0)(5)), "", MemberInfo(0)(5))
        BirthdayStr = IIf(IsDBNull(MemberInfo(0)(6)), "", MemberInfo(0)(6))
        Sign = IIf(IsDBNull(MemberInfo(0)(7)), "", MemberInfo(0)(7))
        Homepage = IIf(IsDBNull(MemberInfo(0)(8)), "", MemberInfo(0)(8))
        From = IIf(IsDBNull(MemberInfo(0)(9)), "", MemberInfo(0)(9))
        FaceFile = IIf(IsDBNull(MemberInfo(0)(10)), "", MemberInfo(0)(10))
        ' Width and Height have no DBNull check and are converted straight to Integer.
        Width = MemberInfo(0)(11)
        Height = MemberInfo(0)(12)

        TestStr = Replace(TestStr, "{Email}", Email)
        TestStr = Replace(TestStr, "{OICQ}", OICQ)
        TestStr = Replace(TestStr, "{ICQ}", ICQ)
        TestStr = Replace(TestStr, "{MSN}", MSN)
        TestStr = Replace(TestStr, "{密码问题}", PasswordQuestion)
        TestStr = Replace(TestStr, "{头像}", FaceFile)
        TestStr = Replace(TestStr, "{高度}", CStr(Height))
        TestStr = Replace(TestStr, "{宽度}", CStr(Width))

        ' Only the exact stored value 男 checks the first option; any other value, empty included,
        ' checks the second.
        If Sex = "男" Then
            TestStr = Replace(TestStr, "{男}", "Checked")
            TestStr = Replace(TestStr, "{女}", "")
        Else
            TestStr = Replace(TestStr, "{男}", "")
            TestStr = Replace(TestStr, "{女}", "Checked")
        End If

        ' A stored value that does not split into exactly three parts, such as an empty one, is
        ' shown as 1900-1-1.
        BirthdayArr = Split(BirthdayStr, "-")

        If BirthdayArr.Length = 3 Then
            TestStr = Replace(TestStr, "{年}", BirthdayArr(0))
            TestStr = Replace(TestStr, "{月}", BirthdayArr(1))
            TestStr = Replace(TestStr, "{日}", BirthdayArr(2))
        Else
            TestStr = Replace(TestStr, "{年}", "1900")
            TestStr = Replace(TestStr, "{月}", "1")
            TestStr = Replace(TestStr, "{日}", "1")
        End If

        TestStr = Replace(TestStr, "{个人签名}", Sign)
        TestStr = Replace(TestStr, "{主页}", Homepage)
        TestStr = Replace(TestStr, "{来自}", From)

        Return TestStr

    End Function
    '------------------
    '函数: IsValidEmail(email)
    '描述: 检查一E-mail地址是否合法
    '参数: email - 要检查的E-mail地址
    '返回: 如果合法返回True，否则返回False
    Private Function IsValidEmail(ByVal email) As Boolean
        ' The result starts as True and is cleared by any failing check; each early Exit Function
        ' returns False.
        IsValidEmail = True
        Dim intI
        Dim intDot
        Dim intAscii
        Dim arrEmail
        Dim strItem
        ' Exactly one @ is required: splitting a@b@c gives UBound 2, which fails.
        arrEmail = Split(email, "@")
        If UBound(arrEmail) <> 1 Then
            IsValidEmail = False '@的数目不是一个
        Else
            ' Each side must be non-empty and may hold only letters, digits, underscore, hyphen
            ' and dot. Neither side may start or end with a dot.
            For Each strItem In arrEmail
                If Len(strItem) <= 0 Then
                    IsValidEmail = False
                    Exit Function
                End If
                '检查标准的字母，数字和下划线
                For intI = 1 To Len(strItem)
                    intAscii = LCase(Mid(strItem, intI, 1))
                    If (InStr("abcdefghijklmnopqrstuvwxyz_-.", intAscii) <= 0 And Not IsNumeric(intAscii)) Then
                        IsValidEmail = False
                        Exit Function
                    End If
                Next
                '点不能作为开头或结尾
                If (Left(strItem, 1) = "." Or Right(strItem, 1) = ".") Then
                    IsValidEmail = False
                    Exit Function
                End If
            Next
            '检查分开的两部分应该含有我们规定的东西
            '到了这里，可以确信已经"@"是包含在整个的email字符串中
            '剩下的主要任务就是检查"."是在"@"之后，并且由至少两位组成
            If InStr(arrEmail(1), ".") <= 0 Then ' 在"@"之后的.的数目
                IsValidEmail = False
            Else
                ' This counts the characters after the domain's last dot. For ab.xy, Len 5 minus
                ' InStrRev 3 gives 2, which passes; ab.x gives 1, which fails.
                intDot = Len(arrEmail(1)) - InStrRev(arrEmail(1), ".")
                If intDot < 2 Then
                    '至少两个字母，如 .cn、.com、.info
                    IsValidEmail = False
                Else
                    ' Consecutive dots are checked across the whole address, not per side.
                    If InStr(email, "..") > 0 Then '不能出现连续的.
                        IsValidEmail = False
                    End If
                End If
            End If
        End If
    End Function
    '----------------
End Class
End Namespace
