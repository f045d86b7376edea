#Region "Namespaces"
Imports System.Web
Imports ObvoTor.Forum.Components
Imports ObvoTor.Forum.Model
#End Region

Namespace Web
''' <summary>
''' 用户登陆
''' </summary>
Public Class Login
    Inherits System.Web.UI.Page

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' The per-request helper. Page_Load disposes it after the chosen action's output is built.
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
        BBS.BoardID = 0
        BBS.Stats = "用户登录"
        BBS.Nav()
        HTML = BBS.Head()
        HTML += IsPost()
        HTML += BBS.Footer()
        BBS.Dispose()
        BBS = Nothing
    End Sub
    Private Function IsPost() As String
        ' The Action match is case-sensitive: "Chk" checks the posted form, "out" logs out, and
        ' any other value, or none at all, shows the login form.
        Select Case Request.QueryString("Action")
            Case "Chk"
                Return ChkPost()
            Case "out"
                Return Logout()
            Case Else
                Return LoginStr()
        End Select
    End Function
    ''' <summary>
    ''' 退出论坛
    ''' </summary>
    Private Function Logout()
        Dim LogOutStr As String
        Dim Temp As String
        ' Both online-table removals run before the cookies are emptied.
        BBS.DelOnlineData(BBS.CookiesID) '删除在线表
        If BBS.FoundUser Then BBS.DelOnlineLoginUser(BBS.MemberName) '删除在线表中的登陆人员用户名
        BBS.MakeCookiesEmpty()
        ' The logout message comes from the Login templates. PageName is then switched to Main for
        ' the shared notice wrapper.
        BBS.Template.PageName = "Login"
        LogOutStr = BBS.Template.ReadTemplate("退出信息")
        BBS.Template.PageName = "Main"
        Temp = BBS.Template.ReadTemplate("提示信息")
        Temp = Replace(Temp, "{论坛名称}", BBS.BBSName)
        Temp = Replace(Temp, "{页面名称}", BBS.Stats)
        Temp = Replace(Temp, "{提示内容}", LogOutStr)
        Return Temp
    End Function
    ''' <summary>
    ''' 登录字符串
    ''' </summary>
    Private Function LoginStr() As String
        BBS.Template.PageName = "Login"
        Dim Temp As String
        Temp = BBS.Template.ReadTemplate("登录页面")
        Temp = Replace(Temp, "{论坛名称}", BBS.BBSName)
        Temp = Replace(Temp, "{页面名称}", BBS.Stats)
        Return Temp
    End Function
    ''' <summary>
    ''' 验证登陆
    ''' </summary>
    Private Function ChkLogin(ByVal UserName As String, ByVal Password As String, _
    ByVal IsHidden As Integer, ByVal CookiesDate As String, ByVal ValidateCode As String) As Boolean
        ' The verification code is checked against the session value before the credentials are
        ' looked up. An empty code leads to error 68 and a mismatch to error 69.
        If ValidateCode = "" Then BBS.GoToErr(68)
        If ValidateCode <> Session("CheckCode") Then BBS.GoToErr(69)
        Dim ChkTest As Boolean = False
        Dim UserInfo As DataRow()
        Dim Sql As Pubsql
        ' Row 0 of the result drives the login: Item(0) = 1 means success, Item(1) is the user id
        ' and Item(2) is the stored user name.
        UserInfo = BBS.ChkLogin(UserName, Password, BBS.UserIP)
        Sql = New Pubsql
        If UserInfo(0).Item(0) = 1 Then
            ' If a different user was already signed in, that user's cookies are emptied first.
            If BBS.FoundUser <> False And Not UserName = BBS.MemberName Then
                BBS.MakeCookiesEmpty()
            End If
            BBS.Cookies("UserID") = CStr(UserInfo(0).Item(1))
            BBS.Cookies("UserName") = CStr(UserInfo(0).Item(2))
            BBS.Cookies("Password") = Password
            BBS.Cookies("CookieDate") = CookiesDate
            BBS.Cookies("CookieDate") = CookiesDate
            BBS.Cookies("Utype") = Sql.GetUserInfo("user_type", UserInfo(0).Item(1))
            If Not IsDBNull(Sql.GetUserInfo("LastLoginTime", UserInfo(0).Item(1))) Then BBS.Cookies("UlastLoginDate") = CStr(Sql.GetUserInfo("LastLoginTime", UserInfo(0).Item(1)))
            If Not IsDBNull(Sql.GetUserInfo("LastLoginIP", UserInfo(0).Item(1))) Then BBS.Cookies("UlastloginIP") = CStr(Sql.GetUserInfo("LastLoginIP", UserInfo(0).Item(1)))
            ' A CookieDate of "1", "30" or "365" sets the expiry that many days ahead. Any other
            ' value stores "0" and leaves Expires unset here.
            Select Case CookiesDate
                Case "1"
                    BBS.Cookies.Expires = Date.Now.AddDays(1)
                Case "30"
                    BBS.Cookies.Expires = Date.Now.AddDays(30)
                Case "365"
                    BBS.Cookies.Expires = Date.Now.AddDays(365)
                Case Else
                    BBS.Cookies("CookieDate") = "0"
            End Select
            Response.Cookies.Add(BBS.Cookies)
            Response.Cookies("IsHidden").Value = IsHidden
            Dim Site As New Pubsql
            Try
                ' The daily login bonus reads the BBS cookie as it came with this request, not the
                ' values just set. If the last-login date differs from today, site_LoginScore is
                ' added to Charm. Any exception is swallowed, so the login still succeeds.
                If Not Site.Format_Time(Request.Cookies("BBS")("UlastLoginDate"), 2) = Site.Format_Time(Now.Date, 2) Then
                    Site.SQLExeSql("Update UserData set Charm=Charm+ " & Site.GetSiteInfo("site_LoginScore") & " where UserID=" & UserInfo(0).Item(1))
                End If
            Catch ex As Exception
            End Try
            ChkTest = True
        End If
        Return ChkTest
    End Function
    Private Function ChkPost() As String
        Dim IsHidden As Integer
        Dim TempIsHidden As String
        Dim CookiesDate As String
        Dim Temp As String
        Dim ResultMsg As String
        Dim MD5 As New MD5
        MD5.Length = 32
        ' IsHidden falls back to 0 unless the posted value is numeric.
        Dim UserName As String = Text.CheckStr(Request.Form("UserName"))
        Dim Password As String = Text.CheckStr(Request.Form("Password"))
        CookiesDate = Request.Form("CookieDate")
        Dim ValidateCode As String = Text.CheckStr(Request.Form("ValidateCode"))
        TempIsHidden = Request.Form("IsHidden")
        IsHidden = 0
        If Text.IsNumeric(TempIsHidden) Then IsHidden = CInt(TempIsHidden)
        ' The password is turned into a 32-character hex MD5 digest before ChkLogin. That digest
        ' is what gets compared and what is stored in the Password cookie.
        If UserName = "" Or Password = "" Then
            BBS.GoToErr(2)
        Else
            Password = MD5.HEXMD5(Password)
        End If
        BBS.Template.PageName = "Login"
        ' The result message comes from the Login templates, while the surrounding notice comes
        ' from Main.
        If ChkLogin(UserName, Password, IsHidden, CookiesDate, ValidateCode) Then
            ResultMsg = BBS.Template.ReadTemplate("登录成功")
            ResultMsg = Replace(ResultMsg, "{用户名}", UserName)
        Else
            ResultMsg = BBS.Template.ReadTemplate("登录失败")
        End If
        BBS.Template.PageName = "Main"
        Temp = BBS.Template.ReadTemplate("提示信息")
        Temp = Replace(Temp, "{论坛名称}", BBS.BBSName)
        Temp = Replace(Temp, "{页面名称}", BBS.Stats)
        Temp = Replace(Temp, "{提示内容}", ResultMsg)
        Return Temp
    End Function
End Class
End Namespace
