Imports ObvoTor.Forum.Model

Namespace Components
    ''' <summary>
    ''' Base for admin pages: it holds per-request state shared by the page helpers, and pages call
    ''' Head, Check, BBS_Error, BBS_Success and Footer in that order of output.
    ''' </summary>
    Public Class Admin_Publics
        Inherits ObvoTor.Forum.Data.MainTask

        Public Pages As Page = New Page()
        Public Template As Template = New Template()
        Public Text As Text = New Text()
        Public Cache As VBCache = New VBCache()

        ''' <summary>
        ''' IsAdmin and AdminName are filled by Check from the session, ErrMsg is rendered by
        ''' BBS_Error and SuccMsg by BBS_Success, so set the message before calling either one.
        ''' </summary>
        Public IsAdmin As Boolean
        Public AdminName As String
        Public ErrMsg As String
        Public SuccMsg As String
        Public LoginIP As String
        ''' <summary>
        ''' Captured once when the object is constructed, not when it is read.
        ''' </summary>
        Public BBSNowTime As Date = Now()

        Public Sub New()
            ' Prefers the forwarded-for header; a missing header compares equal to "" in VB, so
            ' the fallback to REMOTE_ADDR covers both the absent and the empty case.
            LoginIP = System.Web.HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_FOR")
            If (LoginIP = "") Then
                LoginIP = System.Web.HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
            End If
        End Sub

        ''' <summary>
        ''' No type is declared, so the property returns Object holding a fixed string.
        ''' </summary>
        Public ReadOnly Property Version()
            Get
                Return ("Version 3.2.0 MS SQL版")
            End Get
        End Property

        Sub Write(ByVal Str As String)
            System.Web.HttpContext.Current.Response.Write(Str)
        End Sub

        Sub Head()
            Write("<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">") : Write(vbNewLine)
            Write("<HTML>") : Write(vbNewLine)
            Write("<HEAD>") : Write(vbNewLine)
            Write("<title>BBS论坛-管理页面</title>") : Write(vbNewLine)
            Write("<meta http-equiv=""Content-Type"" content=""text/html; charset=gb2312"">") : Write(vbNewLine)
            Write("<meta name=keywords content=""BBS"">") : Write(vbNewLine)
            Write("<meta name=""description"" content=""BBS"">") : Write(vbNewLine)
            Write("<link href=""Images/style.css"" rel=""stylesheet"" type=""text/css"">") : Write(vbNewLine)
            Write("</HEAD>")
        End Sub

        ''' <summary>
        ''' Same markup as Head(), then an authority check, so a denied request gets the page head,
        ''' the error box and the footer, and then the response ends.
        ''' </summary>
        Sub Head(ByVal Str As String)
            Write("<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">") : Write(vbNewLine)
            Write("<HTML>") : Write(vbNewLine)
            Write("<HEAD>") : Write(vbNewLine)
            Write("<title>BBS论坛-管理页面</title>") : Write(vbNewLine)
            Write("<meta http-equiv=""Content-Type"" content=""text/html; charset=gb2312"">") : Write(vbNewLine)
            Write("<meta name=keywords content=""BBS"">") : Write(vbNewLine)
            Write("<meta name=""description"" content=""BBS"">") : Write(vbNewLine)
            Write("<link href=""Images/style.css"" rel=""stylesheet"" type=""text/css"">") : Write(vbNewLine)
            Write("</HEAD>")
            Check(Str)
        End Sub

        ''' <summary>
        ''' Authority is the single permission name this page requires.
        ''' </summary>
        Sub Check(ByVal Authority As String)
            Me.IsAdmin = System.Web.HttpContext.Current.Session.Item("IsAdmin")
            Me.AdminName = System.Web.HttpContext.Current.Session.Item("AdminName")
            ' The session list is wrapped in commas so only whole entries match: with a session
            ' value of "a,b", ",a,b," contains ",b," and passes, while "c" gives 0 and fails. A
            ' false or missing IsAdmin also fails, and because Or is used, both sides are always
            ' evaluated.
            If Not IsAdmin Or InStr("," & System.Web.HttpContext.Current.Session.Item("Authority") & ",", "," & Authority & ",") = 0 Then
                ErrMsg = "<li>本页面为管理员专用，请<a href=admin_login.aspx target=_top>登陆</a>后进入。<br><li>您没有管理本页面的权限。"
                ' BBS_Error finishes through Footer, so code after a failed Check does not run.
                BBS_Error()
            End If
        End Sub

        Sub BBS_Error()
            Write("<br>") : Write(vbNewLine)
            Write("<table cellpadding=3 cellspacing=1 align=center class=""tableBorder"" style=""width:75%"">") : Write(vbNewLine)
            Write("<tr align=center>") : Write(vbNewLine)
            Write("<th width=""100%"" height=25 colspan=2>错误信息") : Write(vbNewLine)
            Write("</td>") : Write(vbNewLine)
            Write("</tr>") : Write(vbNewLine)
            Write("<tr>") : Write(vbNewLine)
            ' ErrMsg is written without encoding, so it may carry HTML such as the login link set
            ' in Check.
            Write("<td width=""100%"" class=""Forumrow"" colspan=2>") : Write(ErrMsg) : Write("</td></tr>") : Write(vbNewLine)
            Write("<tr>") : Write(vbNewLine)
            ' The back link relies on browser history instead of the referrer.
            Write("<td class=""Forumrow"" valign=middle colspan=2 align=center><a href=""javascript:history.go(-1)""><<返回上一页</a></td></tr>") : Write(vbNewLine)
            Write("</table><br>") : Write(vbNewLine)
            Footer()
        End Sub

        Sub Footer()
            Write("<table align=center >") : Write(vbNewLine)
            Write("<tr align=center><td width=""100%"" class=copyright>") : Write(vbNewLine)
            Write("BBS Version 3.2.0 MS SQL版, Copyright &copy; 2004-2008 <a href=""#"" target=""_blank""><font color=#708796><b>BBS</b></font></a>. All Rights Reserved .") : Write(vbNewLine)
            Write("</td>") : Write(vbNewLine)
            Write("</tr>") : Write(vbNewLine)
            Write("</table>") : Write(vbNewLine)
            Write("</body>") : Write(vbNewLine)
            Write("</html>") : Write(vbNewLine)
            ' Dispose is called before the response ends, because no caller code runs after this
            ' point.
            Dispose()
            ' Response.End stops the request, so every page ends here whenever it calls BBS_Error,
            ' BBS_Success or Footer.
            System.Web.HttpContext.Current.Response.End()
        End Sub

        Sub BBS_Success()
            Write("<br>") : Write(vbNewLine)
            Write("<table cellpadding=0 cellspacing=0 align=center class=""tableBorder"" style=""width:75%"">") : Write(vbNewLine)
            Write("<tr align=center>") : Write(vbNewLine)
            Write("<th width=""100%"" height=25 colspan=2>成功信息") : Write(vbNewLine)
            Write("</td>") : Write(vbNewLine)
            Write("</tr>") : Write(vbNewLine)
            Write("<tr>") : Write(vbNewLine)
            Write("<td width=""100%"" class=""forumRowHighlight"" colspan=2 height=25>") : Write(SuccMsg) : Write("</td></tr>") : Write(vbNewLine)
            Write("<tr>") : Write(vbNewLine)
            ' The referrer is HTML-encoded before going into href; with no referrer the link has
            ' an empty target.
            Write("<td class=""forumRowHighlight"" valign=middle colspan=2 align=center><a href=""" & System.Web.HttpUtility.HtmlEncode(System.Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")) & """ ><<返回上一页</a></td></tr>") : Write(vbNewLine)
            Write("</table><br>")
            Footer()
        End Sub

        Sub InsertLog(ByVal Content As String)
            ' AdminName is read again from the session rather than taken from Check, so logging
            ' works even on pages that never called Check.
            AdminName = System.Web.HttpContext.Current.Session("AdminName")
            Admin_InsertLog(AdminName, Content, LoginIP)
        End Sub

    End Class
End Namespace
