Namespace Web
Public Class JumpBoard
    Inherits System.Web.UI.Page

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' The per-request helper. It is disposed at the end of Page_Load, after the dropdown is built.
    ''' </summary>
    Private BBS As New Components.Publics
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
        ' The zone list is reloaded before BuildJumpBoard reads the "BigBoard" cache entry.
        BBS.ReloadBigBoard()
        HTML = BuildJumpBoard()
        BBS.Dispose()
        BBS = Nothing
    End Sub
    Private Function BuildJumpBoard() As String
        Dim BigBoard() As DataRow
        Dim SmallBoard() As DataRow
        Dim BigBoard_LoopID As Integer
        Dim SmallBoard_LoopID As Integer
        Dim SmallBoard_Loop As String
        Dim BigBoard_Loop As String
        Dim Temp As String
        Dim JumpBoard As String
        Dim JumpBoardStr As String
        ' Single quotes are written as \' because the finished select is wrapped in a
        ' single-quoted JavaScript document.write string.
        Dim BoardListStr As String = "<option value=\'BBSList.aspx?BoardID={版块ID}\'>{版块名称}</option>"
        Dim BigStr As String = "<option value=\'#\'>{版块名称}</option>"
        JumpBoard = "<select name=JumpBoard OnChange=\'javascript:location.href=this.value;\'>"
        JumpBoard += "<option value=\'#\' selected>跳转到其他版块</option>"
        JumpBoard &= "{循环版块}</select>"
        BBS.Cache.Name = "BigBoard"
        BigBoard = BBS.Cache.Value
        If BigBoard.Length > 0 Then
            For BigBoard_LoopID = 0 To BigBoard.Length - 1
                BBS.Cache.Name = "SmallBoard_" & BigBoard(BigBoard_LoopID).Item(0)
                If BBS.Cache.IsEmpty() Then
                    BBS.ReloadSmallBoard(CInt(BigBoard(BigBoard_LoopID).Item(0)))
                End If
                SmallBoard_Loop = ""
                SmallBoard = BBS.Cache.Value
                For SmallBoard_LoopID = 0 To SmallBoard.Length - 1
                    ' Boards are indented under their zone with a branch mark and point to
                    ' BBSList.aspx. Zone rows use '#' as their target.
                    Temp = Replace(BoardListStr, "{版块名称}", "&nbsp;&nbsp;├" & SmallBoard(SmallBoard_LoopID).Item(2))
                    Temp = Replace(Temp, "{版块ID}", SmallBoard(SmallBoard_LoopID).Item(1))
                    SmallBoard_Loop &= Temp
                Next
                BigBoard_Loop = Replace(BigStr, "{版块名称}", "╋" & BigBoard(BigBoard_LoopID).Item(1))
                ' JumpBoardStr starts as Nothing, so an empty zone list produces a select with
                ' only the default option.
                JumpBoardStr &= BigBoard_Loop & SmallBoard_Loop
            Next
        End If
        JumpBoard = Replace(JumpBoard, "{循环版块}", JumpBoardStr)
        ' The page output is a script statement rather than raw HTML, ready to be included as
        ' JavaScript.
        JumpBoard = "document.write('" & JumpBoard & "')"
        Return JumpBoard
    End Function
End Class
End Namespace
