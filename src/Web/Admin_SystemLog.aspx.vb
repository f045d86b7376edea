' Admin page that shows system log entries twenty to a page and deletes selected entries or all of
' them. Page_Load calls BBS.Head(3). When the posted Submit value matches one of the two delete
' button captions, it also calls DelLog. MakeSearch returns the table body as an HTML string. It
' fills a template row for each log record and takes the page index, page size, record count and
' pager markup from BBS.Pages.
Namespace Web
    Public Class Admin_SystemLog
        Inherits System.Web.UI.Page

#Region "Web FormDesigner Generated Code"

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub
        Protected WithEvents Repeater1 As System.Web.UI.WebControls.Repeater
        Protected WithEvents Board As System.Web.UI.HtmlControls.HtmlSelect


        'NOTE: The following placeholder declaration is required by the Web Form Designer.
        'Do not delete or move it.
        Private designerPlaceholderDeclaration As System.Object

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region
        Public BBS As New Components.Admin_Publics
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            '在此处放置初始化页的用户代码
            BBS.Head(3)
            ' Or evaluates both comparisons. Any other Submit value, or none, only shows the list.
            If Request("Submit") = "删除" Or Request("Submit") = "清空事件" Then
                DelLog()
            End If
        End Sub
        ''' <summary>
        ''' Each {$...} token in MsgStr is replaced per record by column index: 0 is the ID, 1 the
        ''' content, 2 the time, 4 the user name and 6 the IP. Content, IP and user name are
        ''' HTML-encoded; the ID and time are inserted as plain text.
        ''' </summary>
        Public Function MakeSearch() As String
            Dim MsgStr As String
            Dim NextStr As String
            MsgStr = "<tr align='left'>"
            MsgStr = MsgStr & "		<td height='23' class='Forumrow' align='center'>{$LogContent}</td>"
            MsgStr = MsgStr & "		<td height='23' class='Forumrow' align='center'>{$AddTime}</td>"
            MsgStr = MsgStr & "		<td height='23' class='Forumrow' align='center'>{$LogIP}</td>"
            MsgStr = MsgStr & "		<td height='23' class='Forumrow' align='center'>{$UserName}</td>"
            MsgStr = MsgStr & "     <td height='23' class='Forumrow' align='center'><input type='checkbox' name='checkbox' value='{$ID}'></td>"
            MsgStr = MsgStr & "</tr>"
            Dim sType As Integer
            Dim i As Integer, LogRows() As DataRow
            Dim tmpstr As String
            tmpstr = Request.QueryString("Page")
            ' A missing or rejected Page value falls back to page 1.
            If Model.Text.IsNumeric(tmpstr) Then
                BBS.Pages.PageIndex = CInt(tmpstr)
            Else
                BBS.Pages.PageIndex = 1
            End If
            BBS.Pages.PageSize = 20
            ' An empty or non-numeric LogType gives sType 2. For example, LogType=abc queries type
            ' 2.
            If Request("LogType") = "" Or Not IsNumeric(Request("LogType")) Then
                sType = 2
            Else
                sType = CInt(Request("LogType"))
            End If
            ' The raw LogType text goes to the pager, not sType, so "abc" stays in Other even
            ' though type 2 is queried.
            BBS.Pages.Other = "LogType=" & Request("LogType")
            BBS.Pages.PageJs = "Pages"
            ' The one-argument call supplies the total count. The three-argument call then returns
            ' only the rows of the current page.
            BBS.Pages.RecordCount = BBS.Admin_SystemLog(sType)
            LogRows = BBS.Admin_SystemLog(sType, BBS.Pages.PageIndex, BBS.Pages.PageSize)
            ' With no records, NextStr stays Nothing, and the concatenation at the end adds
            ' nothing, so no pager row is shown.
            If LogRows.Length = 0 Then
                MakeSearch = "<tr align='left'><td height='23' colspan='5' class='Forumrow' align='center'>无相关记录。</td></tr>"

            Else
                For i = 0 To LogRows.Length - 1
                    tmpstr = Replace(MsgStr, "{$ID}", CStr(LogRows(i)(0)))
                    tmpstr = Replace(tmpstr, "{$LogContent}", Server.HtmlEncode(CStr(LogRows(i)(1))))
                    tmpstr = Replace(tmpstr, "{$AddTime}", CStr(LogRows(i)(2)))
                    tmpstr = Replace(tmpstr, "{$LogIP}", Server.HtmlEncode(CStr(LogRows(i)(6))))
                    tmpstr = Replace(tmpstr, "{$UserName}", Server.HtmlEncode(CStr(LogRows(i)(4))))
                    ' MakeSearch starts as Nothing, and & treats it as an empty string on the
                    ' first pass.
                    MakeSearch = MakeSearch & tmpstr

                Next
                NextStr = " <tr align='left'>"
                NextStr = NextStr & " <td height='23' colspan='5' class='forumrowHighlight' align='center'>" & BBS.Pages.ShowPage() & "</td>"
                NextStr = NextStr & "</tr>"

            End If

            MakeSearch = MakeSearch & NextStr
        End Function
        Private Sub DelLog()
            If Request("Submit") = "删除" Then
                ' Browsers post checked boxes of the same name as one comma-joined value, such as
                ' "3, 7". Removing spaces gives "3,7", which matches the pattern. The trailing &
                ' "" turns a missing field into "", which then fails the match.
                Dim Checkbox As String = Replace(Request.Form("Checkbox"), " ", "") & ""
                If Not System.Text.RegularExpressions.Regex.IsMatch(Checkbox, "^\d+(,\d+)*$") Then
                    BBS.ErrMsg = "请指定相关事件。"
                    BBS.BBS_Error()
                    Exit Sub
                End If
                BBS.Admin_SystemLog_Del(Checkbox)
            Else
                ' Any Submit value other than "删除" reaching here is "清空事件", which calls the
                ' no-argument overload.
                BBS.Admin_SystemLog_Del()
            End If
            BBS.SuccMsg = "成功删除日志。注意：两天内的日志会被系统保留。"
            BBS.BBS_Success()
        End Sub
    End Class
End Namespace
