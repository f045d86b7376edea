' Builds the member list page as one HTML string. Page_Load sets board context on the shared BBS
' object and calls Nav. It then concatenates Head, the output of Index and Footer into HTML, and
' disposes BBS last. Index reads a keyword, sort order and page number from the request, counts
' matching members and fetches one page of rows. It fills a per-row template for each row and
' places the rows and pager into the page template.
Namespace Web
Public Class UserList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' This one instance is used by both Page_Load and Index, so it must not be disposed before
    ''' Index returns.
    ''' </summary>
    Dim BBS As Components.Publics = New Components.Publics
    ''' <summary>
    ''' Holds the assembled page text once Page_Load finishes.
    ''' </summary>
    Public HTML As String
#Region "Web 窗体设计器生成的代码"
    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub
    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此调用。
        InitializeComponent()
    End Sub
#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码
        BBS.BoardID = 0
        BBS.Stats = "会员例表"
        BBS.Nav()
        HTML = BBS.Head
        HTML = HTML + Index()
        HTML = HTML + BBS.Footer
        BBS.Dispose()
    End Sub
    Private Function Index() As String
        ' The user check and the setting check both run before any template or query work.
        If BBS.FoundUser = False Then Call BBS.GoToErr(9)
        Dim Str As String
        BBS.Template.PageName = "UserList"
        If BBS.ClassSetting(0) <> 1 Then Call BBS.GoToErr(27)
        Dim Str_List, Str_Page, Str_Sort, Keyword As String
        Dim UserInfo() As DataRow
        Dim SortID, UserCount, i As Integer
        Str = BBS.Template.ReadTemplate("会员列表")
        ' Only applies to a non-empty keyword; each listed character is removed, so "a-b c"
        ' becomes "abc".
        Keyword = Model.Text.CheckStr(Request("Keyword"))
        If Keyword <> "" Then
            Keyword = Replace(Keyword, "-", "")
            Keyword = Replace(Keyword, "%", "")
            Keyword = Replace(Keyword, "+", "")
            Keyword = Replace(Keyword, "'", "")
            Keyword = Replace(Keyword, " ", "")
            Keyword = Replace(Keyword, "!", "")
            Keyword = Replace(Keyword, "]", "")
            Keyword = Replace(Keyword, "[", "")
            Keyword = Replace(Keyword, ")", "")
            Keyword = Replace(Keyword, "(", "")
            Keyword = Replace(Keyword, "-", "")
            Keyword = Replace(Keyword, "/", "")
            Keyword = Replace(Keyword, "=", "")
            Keyword = Replace(Keyword, ",", "")
            Keyword = Replace(Keyword, "'", "")
        End If
        ' An unknown or missing Order leaves SortID at 0 and Str_Sort unset, so the pager link
        ' carries an empty "Order=".
        Select Case Request.QueryString("Order")
            Case "Remark"
                SortID = 1
                Str_Sort = "Remark"
            Case "UserName"
                SortID = 2
                Str_Sort = "UserName"
            Case "Sex"
                SortID = 3
                Str_Sort = "Sex"
            Case "RegistTime"
                Str_Sort = "RegistTime"
                SortID = 4
            Case "GradeID"
                Str_Sort = "GradeID"
                SortID = 5
            Case Else
                SortID = 0
        End Select
        Dim Page As String = Request.QueryString("Page")
        ' A non-numeric or missing Page falls back to 1; "3" gives PageIndex 3.
        If Model.Text.IsNumeric(Page) Then
            BBS.Pages.PageIndex = CInt(Page)
        Else
            BBS.Pages.PageIndex = 1
        End If
        BBS.Pages.PageSize = 20
        ' Carried into pager links so the sort and keyword survive page changes.
        BBS.Pages.Other = "Order=" + Str_Sort + "&Keyword=" + Keyword
        BBS.Pages.PageJs = "Pages"
        ' The count uses the same cleaned keyword as the row query, so RecordCount matches the
        ' filtered list.
        UserCount = BBS.UserListCount(Keyword)
        BBS.Pages.RecordCount = UserCount
        UserInfo = BBS.UserList(SortID, Keyword, BBS.Pages.PageIndex, BBS.Pages.PageSize)
        ' With no rows, Str_Page and Str_List stay unset, and both placeholders are replaced with
        ' nothing.
        If UserCount > 0 And UserInfo.Length > 0 Then
            Dim TemplateStr As String
            TemplateStr = BBS.Template.ReadTemplate("循环会员列表")
            For i = 0 To UserInfo.Length - 1
                Str_List = Replace(TemplateStr, "{用户名}", UserInfo(i)(1))
                Str_List = Replace(Str_List, "{性别}", UserInfo(i)(3))
                ' A homepage is linked only when it passes IsWebLink; its value is HTML-encoded
                ' inside the href.
                If UserInfo(i)(4) <> "" And IsWebLink(CStr(UserInfo(i)(4))) Then
                    Str_List = Replace(Str_List, "{主页}", ("<a href=""" & Server.HtmlEncode(CStr(UserInfo(i)(4)).Trim())) & """><img src=Images/site.gif border=0></a>")
                Else
                    Str_List = Replace(Str_List, "{主页}", "&nbsp;")
                End If

                Str_List = Replace(Str_List, "{来自}", Model.Text.HTMLEnCode(UserInfo(i)(5)))
                Str_List = Replace(Str_List, "{注册日期}", UserInfo(i)(6))
                Str_List = Replace(Str_List, "{上次访问日期}", UserInfo(i)(7))
                Str_List = Replace(Str_List, "{贴子数}", UserInfo(i)(8))
                Str_List = Replace(Str_List, "{积分数}", UserInfo(i)(9))
                Str_Page += Str_List
            Next i
            ' Str_List is reused here to hold the pager markup after the loop.
            Str_List = BBS.Pages.ShowPage()
        End If
        Str = Replace(Str, "{论坛名称}", BBS.BBSName)
        Str = Replace(Str, "{页面名称}", BBS.Stats)
        Str = Replace(Str, "{循环会员列表}", Str_Page)
        Str = Replace(Str, "{翻页}", Str_List)
        Return Str
    End Function
    Private Function IsWebLink(ByVal Url As String) As Boolean
        Dim Value As String = Url.Trim().ToLower()
        If Value.StartsWith("http://") Or Value.StartsWith("https://") Then Return True
        Return Value.IndexOf(":") < 0
    End Function
End Class
End Namespace
