' Builds the forum search-result page from request values. Page_Load strips each value with Repl
' into the page fields, sets up the shared BBS object, and joins the template head, GetHTML's body
' and the footer into HTML. GetHTML picks a search mode from Group, checks and cleans the keyword,
' sets up paging, and asks BBS for a total count and one page of rows. It then fills one template
' copy per row and drops the list and the paging bar into the search template. GetHTML reads and
' may overwrite the fields Page_Load set, so Page_Load must fill them first.
Imports ObvoTor.Forum.Model
Imports ObvoTor.Forum.Components
Namespace Web
Public Class Result
    Inherits System.Web.UI.Page

    Private designerPlaceholderDeclaration As System.Object
    ''' <summary>
    ''' One Publics instance serves the whole request; it is disposed at the end of Page_Load, after
    ''' the footer is read, so nothing may use it after that.
    ''' </summary>
    Dim BBS As New Publics
    ''' <summary>
    ''' The finished page: head, search body, then footer, assembled in that order during Load.
    ''' </summary>
    Public HTML As String
    ''' <summary>
    ''' These six fields hold request values after Repl; GetHTML clears KeyWord and BoardID for the
    ''' fixed Group modes.
    ''' </summary>
    Dim BoardID As String
    Dim KeyWord As String
    Dim TopicType As String
    Dim SearchType As String
    Dim DateType As String
    Dim Group As String
#Region "PageInit"
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region
#Region "Page_Load"
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        BoardID = Repl(Request("BoardID"))
        ' KeyWord goes through Text.CheckStr first and then Repl; the other values only go through
        ' Repl.
        KeyWord = Repl(Text.CheckStr(Request("KeyWord")))
        TopicType = Repl(Request("TopicType"))
        SearchType = Repl(Request("SearchType"))
        Group = Repl(Request("Group"))
        DateType = Repl(Request("DateType"))
        BBS.BoardID = 0
        ' Stats must be set before GetHTML runs, because GetHTML writes BBS.Stats into the
        ' page-name placeholder.
        BBS.Stats = "论坛搜索"
        BBS.Nav()
        HTML = BBS.Head
        HTML += GetHTML()
        HTML += BBS.Footer()

        BBS.Dispose()
    End Sub
#End Region
#Region "GetHTML"
    Private Function GetHTML() As String
        Dim TopicList, re As String
        Dim TopicTurnPageStr, Topic As String
        Dim BoardTurnPageStr, Info As String
        Dim Time, AllCount As Integer
        Dim Result() As DataRow
        Dim Announce, UserName As String
        Dim i, Temp, IsBoard, TitleOnly, TopicOnly As Integer
        Dim Special() As String
        Dim VoteCount, FolderImg, IconImg, BoardList As String
        Dim SearchValue As Integer
        Dim BadChar() As Integer ={91, 92, 304, 305, 430, 431, 437, 438, _
12460, 12461, 12462, 12463, 12464, 12465, 12466, 12467, 12468, 12469, 12470, 12471, _
12472, 12473, 12474, 12475, 12476, 12477, 12478, 12479, 12480, 12481, 12482, 12483, _
12485, 12486, 12487, 12488, 12489, 12490, 12496, 12497, 12498, 12499, 12500, 12501, _
12502, 12503, 12504, 12505, 12506, 12507, 12508, 12509, 12510, 12532, 12533, 65339, _
65340}
        Dim UnCanUse() As String = New String() {"~", "!", "@", "#", "$", "%", "^", "&", "*", "(", ")", "_", _
"+", "=", "`", "[", "]", "{", "}", ";", ":", """", "'", ",", "<", ">", ".", "/", _
"\", "|", "?", "_", "about", "1", "2", "3", "4", "5", "6", "7", "8", "9", "0", _
"a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", "m", "n", "o", "p", _
"q", "r", "s", "t", "u", "v", "w", "x", "y", "z", "after", "all", "also", "an", _
"and", "another", "any", "are", "as", "at", "be", "because", "been", "before", _
"being", "between", "both", "but", "by", "came", "can", "come", "could", "did", _
"do", "each", "for", "from", "get", "got", "had", "has", "have", "he", "her", _
"here", "him", "himself", "his", "how", "if", "in", "into", "is", "it", "like", _
"make", "many", "me", "might", "more", "most", "much", "must", "my", "never", _
"now", "of", "on", "only", "or", "other", "our", "out", "over", "said", "same", _
"see", "should", "since", "some", "still", "such", "take", "than", "that", "the", _
"their", "them", "then", "there", "these", "they", "this", "those", "through", _
"to", "too", "under", "up", "very", "was", "way", "we", "well", "were", "what", _
"where", "which", "while", "who", "with", "would", "you", "your", "的", "一", _
"不", "在", "人", "有", "是", "为", "以", "于", "上", "他", "而", "后", "之", "来", _
"及", "了", "因", "下", "可", "到", "由", "这", "与", "也", "此", "但", "并", "个", _
"其", "已", "无", "小", "我", "们", "起", "最", "再", "今", "去", "好", "只", "又", _
"或", "很", "亦", "某", "把", "那", "您", "乃", "它"}
        ' The member name is passed through Repl and later goes to both search calls; when
        ' BBS.FoundUser is false, error 9 is raised.
        UserName = Repl(BBS.MemberName)
        If Not BBS.FoundUser Then BBS.GoToErr(9)
        BBS.Template.PageName = "Result"
        Announce = BBS.Template.ReadTemplate("搜索信息")
        Announce = Replace(Announce, "{论坛名称}", BBS.BBSName)
        Announce = Replace(Announce, "{页面名称}", BBS.Stats)
        ' Today, Myself and IsDigest map to SearchValue 1, 2 and 3, clear KeyWord and BoardID, and
        ' leave IsBoard, TitleOnly, TopicOnly and Time at 0. Any other Group, including an empty
        ' one, is keyword search with SearchValue 4.
        Select Case Group
            Case "Today"
                SearchValue = 1
                KeyWord = ""
                BoardID = ""
            Case "Myself"
                SearchValue = 2
                KeyWord = ""
                BoardID = ""
            Case "IsDigest"
                SearchValue = 3
                KeyWord = ""
                BoardID = ""
            Case Else
                SearchValue = 4
                ' An empty keyword is an error only in keyword mode.
                If KeyWord = "" Then BBS.GoToErr(47)
                ' A keyword containing any listed code point, anywhere in it, raises error 69;
                ' this runs on the full keyword, before the cut to 100 characters.
                For i = 0 To BadChar.Length - 1
                    If InStr(KeyWord, ChrW(BadChar(i))) > 0 Then
                        Call BBS.GoToErr(69)
                        Exit For
                    End If
                Next
                ' The 100-character cut comes first, so the replacements below cannot change the
                ' length; each listed mark, including the full-width space, becomes a plain space.
                KeyWord = Left(KeyWord, 100)
                KeyWord = Replace(KeyWord, "!", " ")
                KeyWord = Replace(KeyWord, "]", " ")
                KeyWord = Replace(KeyWord, "[", " ")
                KeyWord = Replace(KeyWord, ")", " ")
                KeyWord = Replace(KeyWord, "(", " ")
                KeyWord = Replace(KeyWord, "　", " ")
                KeyWord = Replace(KeyWord, "-", " ")
                KeyWord = Replace(KeyWord, "/", " ")
                KeyWord = Replace(KeyWord, "+", " ")
                KeyWord = Replace(KeyWord, "=", " ")
                KeyWord = Replace(KeyWord, ",", " ")
                KeyWord = Replace(KeyWord, "'", " ")
                ' This compares the whole cleaned keyword with each entry, not substrings. "the"
                ' is rejected, but "the forum" passes.
                For i = 0 To UnCanUse.Length - 1
                    If KeyWord = UnCanUse(i) Then
                        Call BBS.GoToErr(69)
                        Exit For
                    End If
                Next
                ' "all" leaves IsBoard at 0. Otherwise the commas are dropped only for the digit
                ' check, so "3,5,12" is tested as "3512", and BoardID itself keeps its commas.
                If BoardID <> "all" Then
                    BoardList = Replace(BoardID, ",", "")
                    If Not Text.IsNumeric(BoardList) Then BBS.GoToErr(1)
                    IsBoard = 1
                End If
                ' TitleOnly is 1 for a title-only search and 0 for title and content.
                If SearchType = "Title" Then TitleOnly = 1 Else TitleOnly = 0
                ' TopicOnly is 1 only for the exact value "1"; otherwise it keeps its default 0.
                If TopicType = "1" Then TopicOnly = 1
                ' Time stays 0 unless DateType is numeric and positive: "30" gives 30, while "0",
                ' "-5" or "abc" leave 0.
                If DateType <> "" Then
                    If Text.IsNumeric(DateType) Then
                        If CInt(DateType) > 0 Then
                            Time = CInt(DateType)
                        End If
                    End If
                End If
        End Select

        ' Page is read only from the query string; any value Text.IsNumeric rejects falls back to
        ' page 1.
        Dim PageStr As String = Request.QueryString("Page")
        If Text.IsNumeric(PageStr) Then
            BBS.Pages.PageIndex = CInt(PageStr)
        Else
            BBS.Pages.PageIndex = 1
        End If
        BBS.Pages.PageSize = 20
        BBS.Pages.PageJs = "Pages"
        ' Each value is URL-encoded for the paging links. The keyword here is the cleaned one, and
        ' in the fixed modes KeyWord and BoardID are empty.
        BBS.Pages.Other = "Keyword=" & Server.UrlEncode(KeyWord) & "&Group=" & Server.UrlEncode(Group) & _
            "&SearchType=" & Server.UrlEncode(SearchType) & "&TopicType=" & Server.UrlEncode(TopicType) & _
            "&DateType=" & Server.UrlEncode(DateType) & "&BoardID=" & Server.UrlEncode(BoardID)
        ' The count and the page of rows get the same eight filter values; the row call adds page
        ' index, page size and 0.
        AllCount = BBS.SearchReCount(UserName, KeyWord, BoardID, SearchValue, IsBoard, TopicOnly, Time, TitleOnly)
        BBS.Pages.RecordCount = AllCount
        Result = BBS.SearchResult(UserName, KeyWord, BoardID, SearchValue, IsBoard, TopicOnly, Time, TitleOnly, BBS.Pages.PageIndex, BBS.Pages.PageSize, 0)

        ' Rows are written only when the count and the fetched page are both non-empty.
        If AllCount > 0 And Result.Length > 0 Then
            TopicList = BBS.Template.ReadTemplate("循环标题列表")
            Info = BBS.Template.ReadTemplate("查看贴子跳转")
            For i = 0 To Result.Length - 1
                VoteCount = ""
                PageStr = ""
                Topic = CStr(Result(i)(2))
                ' The title is HTML-encoded before the bold and font tags are wrapped around it,
                ' so only those added tags stay markup.
                Topic = Text.HTMLEnCode(Topic)
                ' Column 14 holds "colour|flag". A flag of "1" bolds the title, and any colour
                ' except an empty one or "black" in any case wraps it in a FONT tag.
                Special = Split(CStr(Result(i)(14)), "|")
                If Special(1) = "1" Then Topic = "<B>" & Topic & "</B>"
                If Not LCase(Special(0)) = "black" And Not Special(0) = "" Then
                    Topic = "<FONT  COLOR=" & Special(0) & ">" & Topic & "</FONT>"
                End If
                re = Replace(TopicList, "{帖子标题}", Topic)
                ' Temp is the number of 10-reply pages, rounded up from column 6: 20 gives 2, 25
                ' gives 3. A jump link is built only above 2 pages, that is, from 21 replies.
                If (Result(i)(6) Mod 10) = 0 Then
                    Temp = Result(i)(6) \ 10
                Else
                    Temp = CInt(Result(i)(6) \ 10 + 1)
                End If
                If Temp > 2 Then
                    PageStr = Replace(Info, "{版块ID}", CStr(Result(i)(1)))
                    PageStr = Replace(PageStr, "{贴子ID}", CStr(Result(i)(0)))
                    PageStr = Replace(PageStr, "{跳页}", CStr(Temp))
                End If
                ' Column 15 names an icon file under Images/Icon; an empty value gives no image.
                If Result(i)(15) <> "" Then
                    IconImg = "<img Src='Images/Icon/" & Result(i)(15) & "'>"
                Else
                    IconImg = ""
                End If

                ' A zero in column 10 marks a normal topic, whose image comes from column 9: 1 to
                ' 4 pick fixed images. Any other value shows the hot image above 10 replies in
                ' column 6. Non-zero column 10 rows use the vote image plus the count from column
                ' 11, and column 9 equal to 4 overrides the image.
                If Result(i)(10) = 0 Then
                    Select Case Result(i)(9)
                        Case 1
                            FolderImg = "BEST_Folder.gif"
                        Case 2
                            FolderImg = "Top_Folder.gif"
                        Case 3
                            FolderImg = "AllTop_Folder.gif"
                        Case 4
                            FolderImg = "Lock_Folder.gif"
                        Case Else
                            If Result(i)(6) > 10 Then    '回复数大于10为热点帖子
                                FolderImg = "Hot_Folder.gif"
                            Else
                                FolderImg = "Folder.gif"
                            End If
                    End Select
                Else
                    FolderImg = "VOTE_Folder.gif"
                    VoteCount = "&nbsp;&nbsp;票数:" & Result(i)(11)
                    If Result(i)(9) = 4 Then FolderImg = "LockFolder.gif"
                End If

                ' Columns 0 and 1 fill the topic and board ids, column 3 the author, column 4 the
                ' post date, column 5 and column 6 their two counts, and column 12 the last
                ' replier.
                re = Replace(re, "{版块ID}", CStr(Result(i)(1)))
                re = Replace(re, "{贴子ID}", CStr(Result(i)(0)))
                re = Replace(re, "{投票数}", VoteCount)
                re = Replace(re, "{帖子类型图片}", FolderImg)
                re = Replace(re, "{图标}", IconImg)
                re = Replace(re, "{快速翻页}", PageStr)
                re = Replace(re, "{主题发表者}", CStr(Result(i)(3)))
                re = Replace(re, "{发表日期}", FormatDateTime(CDate(Result(i)(4)), DateFormat.ShortDate))
                re = Replace(re, "{回复}", CStr(Result(i)(6)))
                re = Replace(re, "{查看}", CStr(Result(i)(5)))
                re = Replace(re, "{主题发表者}", CStr(Result(i)(3)))
                re = Replace(re, "{最后回贴作者}", CStr(Result(i)(12)))
                ' The last-reply cell joins the short date and short time of column 13 with a
                ' non-breaking space.
                re = Replace(re, "{最后回贴时间}", FormatDateTime(CDate(Result(i)(13)), DateFormat.ShortDate) & "&nbsp;" & FormatDateTime(CDate(Result(i)(13)), DateFormat.ShortTime))
                TopicTurnPageStr += re
            Next i
        End If
        ' The paging bar comes from BBS.Pages only when the count is positive; otherwise it is
        ' empty.
        If AllCount > 0 Then
            BoardTurnPageStr = BBS.Pages.ShowPage
        Else
            BoardTurnPageStr = ""
        End If
        ' Both placeholders are filled even when there are no rows.
        Announce = Replace(Announce, "{循环标题列表}", TopicTurnPageStr)
        Announce = Replace(Announce, "{翻页}", BoardTurnPageStr)
        Return Announce
    End Function
#End Region
#Region "Web Form Designer Generated Code"

    '这个调用是 Web 窗体设计器所必需的。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region
#Region "Filter Failed Char"
    ''' <summary>
    ''' Removes ";", "--", "'" and "%" in that order. Order matters: "a;-;-b" loses its semicolons
    ''' to become "a--b", and then "ab".
    ''' </summary>
    Private Function Repl(ByVal Str As String) As String
        Str = Replace(Str, ";", "")
        Str = Replace(Str, "--", "")
        Str = Replace(Str, "'", "")
        Str = Replace(Str, "%", "")
        Repl = Str
    End Function
#End Region

End Class
End Namespace
