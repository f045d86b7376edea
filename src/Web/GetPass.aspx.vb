Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ObvoTor.Forum.Model

Namespace Web
Public Class GetPass
    Inherits System.Web.UI.Page

    Dim BBS As New Components.Publics
    Public HTML As String

    ''' <summary>
    ''' These fields are shared across steps: Main fills UserName from the form before it
    ''' dispatches, and each step method reads it from there.
    ''' </summary>
    Private UserName As String
    Private Question As String
    Private Answer As String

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        BBS.BoardID = 0
        BBS.Stats = "忘记密码"
        BBS.Nav()

        HTML = BBS.Head

        HTML += Main()

        HTML += BBS.Footer
        BBS.Dispose()
        BBS = Nothing
    End Sub


    ''' <summary>
    ''' Reads the outer "忘记密码" template and then picks a step from the query-string action. The
    ''' steps run in order: enter the user name, answer the stored question, set a new password. The
    ''' HTML for each step goes into {显视内容}.
    ''' </summary>
    Private Function Main() As String
        Dim Temp As String
        Dim TempStr As String
        UserName = Text.CheckStr(Request.Form("UserName"))


        BBS.Template.PageName = "GetPass"

        Temp = BBS.Template.ReadTemplate("忘记密码")

        '不是提交的数据，指重新加载页面
        If Not BBS.ChkPost Then BBS.GoToErr(4)

        ' The ChkPost check above applies to every branch, the plain user-name form included; if
        ' it fails, error 4 is raised.
        Select Case Request.QueryString("action")
            Case "ChkUserName" '判断用户名
                TempStr = ChkUserName()
            Case "ChkAnswer" '判断密码答案
                TempStr = ChkAnswer()
            Case "ChangePass" '更改密码
                Temp = ChangePass()
            Case Else '第一步，输入用户名
                TempStr = Normal()
        End Select

        Temp = Replace(Temp, "{论坛名称}", BBS.BBSName)
        Temp = Replace(Temp, "{页面名称}", BBS.Stats)
        Temp = Replace(Temp, "{显视内容}", TempStr)
        Return Temp
    End Function

    '''''''''''''''''''''''''''普通输入用户名''''''''''''''''''''''''''''
    Private Function Normal() As String
        Return BBS.Template.ReadTemplate("输入用户名")
    End Function

    '''''''''''''''''''''''''''检查用户名''''''''''''''''''''''''''''
    Private Function ChkUserName() As String
        ' An empty user name raises error 2, and a name with no rows raises error 3. Column 0 of
        ' the first row is the stored question, which is echoed into the answer form.
        Dim Temp As String
        If UserName = "" Then BBS.GoToErr(2)
        Dim MyDataRow() As DataRow
        MyDataRow = BBS.GetPassData(UserName)
        If MyDataRow.Length = 0 Then BBS.GoToErr(3)
        Question = MyDataRow(0).Item(0)

        Temp = BBS.Template.ReadTemplate("输入答案")
        Temp = Replace(Temp, "{用户名}", UserName)
        Temp = Replace(Temp, "{密码问题}", Question)
        Return Temp
    End Function

    '''''''''''''''''''''''''''检查答案''''''''''''''''''''''''''''

    Private Function ChkAnswer() As String
        ' A 32-character hex MD5 is used so that the posted answer can be compared with the stored
        ' value in column 1.
        Dim Temp As String
        Dim MD5 As New MD5
        MD5.Length = 32

        If UserName = "" Then BBS.GoToErr(2)
        Question = Text.CheckStr(Request.Form("Question"))
        Answer = Text.CheckStr(Request.Form("Answer"))

        Dim MyDataRow() As DataRow
        MyDataRow = BBS.GetPassData(UserName)
        If MyDataRow.Length = 0 Then BBS.GoToErr(3)
        ' Error 38 is raised if either the posted question differs from the stored one or the
        ' hashed answer does not match.
        If Not MyDataRow(0).Item(0) = Question Or Not MD5.HEXMD5(Answer) = MyDataRow(0).Item(1) Then BBS.GoToErr(38)


        Temp = BBS.Template.ReadTemplate("更改密码")
        Temp = Replace(Temp, "{用户名}", UserName)
        Temp = Replace(Temp, "{密码问题}", Question)
        ' The answer is put back into the change-password form in plain text, so that the final
        ' step can hash it and submit it again.
        Temp = Replace(Temp, "{密码答案}", Answer)

        Return Temp
    End Function

    '''''''''''''''''''''''''''重设密码''''''''''''''''''''''''''''
    Private Function ChangePass() As String
        Dim Password As String
        Dim ChkPassword As String

        Dim MD5 As New MD5
        MD5.Length = 32

        If UserName = "" Then BBS.GoToErr(2)
        Password = Text.CheckStr(Request.Form("Password"))
        ChkPassword = Text.CheckStr(Request.Form("ChkPassword"))
        ' The two password fields must be identical and not empty; otherwise error 31 is raised.
        If Password <> ChkPassword Or Password = "" Then BBS.GoToErr(31)
        Password = MD5.HEXMD5(Password)

        Question = Text.CheckStr(Request.Form("Question"))
        Answer = Text.CheckStr(Request.Form("Answer"))
        ' The password and the answer are both hashed before the four-argument GetPassData call. A
        ' result of 1 raises error 3, 2 raises error 38, and any other value is treated as
        ' success.
        Answer = MD5.HEXMD5(Answer)


        Select Case BBS.GetPassData(UserName, Password, Question, Answer)
            Case 1
                BBS.GoToErr(3)
            Case 2
                BBS.GoToErr(38)
        End Select

        Dim Temp1 As String
        Dim Temp2 As String

        ' The GetPass prompt is read while PageName is still "GetPass". After that, PageName
        ' switches to Main for the frame that wraps it.
        Temp1 = BBS.Template.ReadTemplate("提示信息")
        BBS.Template.PageName = "Main"
        Temp2 = BBS.Template.ReadTemplate("提示信息")
        Temp2 = Replace(Temp2, "{提示内容}", Temp1)
        Return Temp2
    End Function


End Class
End Namespace
