' Builds the forum search page. Page_Load clears the board ID, sets the page title and navigation,
' and wraps SearchPage between the shared header and footer. SearchPage requires a found user and
' reads the search templates. For each parent board in the BigBoard cache, it emits one option for
' the parent followed by indented options for every sub-board from that parent's SmallBoard_ cache
' entry.
Namespace Web
Public Class Search
    Inherits System.Web.UI.Page

    Private BBS As New ObvoTor.Forum.Components.Publics
    Public HTML As String

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该方法调用
        InitializeComponent()
    End Sub

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Setting BoardID to 0 before Nav makes the navigation forum-wide rather than tied to one
        ' board.
        BBS.BoardID = 0
        BBS.Stats = "论坛搜索"
        BBS.Nav()
        HTML = BBS.Head
        HTML += SearchPage()
        HTML += BBS.Footer
        BBS.Dispose()
    End Sub
    Private Function SearchPage() As String
        If Not BBS.FoundUser Then BBS.GoToErr(9)

        Dim Tmp As String
        Dim TmpTitle As String

        Dim TmpList As String
        Dim I, K As Integer
        Dim TmpPost As String
        Dim SubBoardOption As String
        Dim TmpString As String
        Dim HiddenID As String

        BBS.Template.PageName = "Search"
        TmpTitle = BBS.Template.ReadTemplate("搜索页面")
        Tmp = BBS.Template.ReadTemplate("循环版块")

        BBS.Cache.Name = "BigBoard"
        Dim Board() As DataRow = CType(BBS.Cache.Value, DataRow())
        If Board.Length > 0 Then
            For I = 0 To Board.Length - 1
                BBS.Cache.Name = "SmallBoard_" & Board(I)(0)
                ' SavePost deletes these entries after new posts, so an empty entry is refilled
                ' here before its Value is read.
                If BBS.Cache.IsEmpty Then BBS.ReloadSmallBoard(CInt(Board(I)(0)))
                HiddenID = ""
                TmpPost = ""
                Dim TmpBoard() As DataRow = CType(BBS.Cache.Value, DataRow())
                For K = 0 To TmpBoard.Length - 1
                    ' Sub-board rows use column 1 for the ID and column 2 for the name.
                    HiddenID = HiddenID & TmpBoard(K)(1) & ","
                    SubBoardOption = Replace(Tmp, "{版块名称}", "&nbsp;&nbsp;├" & TmpBoard(K)(2))
                    SubBoardOption = Replace(SubBoardOption, "{版块ID}", CStr(TmpBoard(K)(1)))
                    TmpPost += SubBoardOption
                Next
                TmpString = Replace(Tmp, "{版块名称}", "╋" & Board(I)(1))
                ' The parent's option value lists all its sub-board IDs, so sub-boards 5 and 7
                ' give "5,7,0".
                TmpString = Replace(TmpString, "{版块ID}", HiddenID & "0") '在最后加0，以免隐藏ID数组越界
                TmpList = TmpList & TmpString & TmpPost
            Next
        End If

        TmpTitle = Replace(TmpTitle, "{循环版块}", TmpList)
        TmpTitle = Replace(TmpTitle, "{论坛名称}", BBS.BBSName)
        TmpTitle = Replace(TmpTitle, "{页面名称}", BBS.Stats)
        SearchPage = TmpTitle
    End Function

End Class
End Namespace
