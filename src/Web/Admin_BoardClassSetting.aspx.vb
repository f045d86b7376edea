Namespace Web
Public Class Admin_BoardClassSetting
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared helper used for the header, data access, cache clearing, logging and the success
    ''' message.
    ''' </summary>
    Public BBS As New Components.Admin_Publics

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器需要该方法调用
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        BBS.Head(7)
        ' The query-string lookup ignores case, so the form target "?action=BoardSeting" matches
        ' this check. The value must stay spelled the same in both places.
        If Request("Action") = "BoardSeting" Then SaveBoardSetting()

    End Sub
    '保存设置
    Public Sub SaveBoardSetting()
        ' Each generated child-board form holds one BoardID hidden field and one ClassID select,
        ' so a post carries the pair for a single board.
        Dim BoardID As String = Request.Form("BoardID")
        Dim ClassID As String = Request.Form("ClassID")

        BBS.Admin_BoardClassSetting(BoardID, ClassID)

        ' Clears the "SysNav" cache entry after the class is saved.
        BBS.Cache.DelCache("SysNav")

        BBS.InsertLog("论坛用户权限设置成功 版块ID为:" & BoardID)

        BBS.SuccMsg = "论坛用户权限管理设置成功"
        BBS.BBS_Success()
    End Sub

    '论坛用户权限管理
    Public Function BoardSetting() As String
        Dim BoardRow As String
        Dim BoardRows As String = ""
        Dim ClassRow As String
        Dim ChildBoardRows As String
        Dim ChildBoardRow As String

        Dim i As Integer
        Dim s As Integer
        Dim y As Integer

        Dim ClassRowV As DataRow()
        Dim BoardRowV As DataRow()
        Dim ChildBoardRowV As DataRow()

        Dim ClassRowV_Length As Integer
        Dim BoardRowV_Length As Integer
        Dim ChildBoardRowV_Length As Integer

        Dim BoardTemp As String
        Dim ChildBoardTemp As String
        Dim ClassTemp As String
        Dim ClassOptions As String
        Dim Temp As String


        Temp = "<table width='95%' border='0' cellspacing='0' cellpadding='3'  align=center class='tableBorder'>"
        Temp = Temp & "<tr> "
        Temp = Temp & "<th width='55%' height='23' align=left>&nbsp;分版面用户权限设置</th>"
        Temp = Temp & "<th width='45%' align=left>操作</th>"
        Temp = Temp & "</tr>"

        ' The text in braces is a placeholder that Replace fills in for each board.
        BoardTemp = " <tr align=left> "
        BoardTemp = BoardTemp & "<td height='22' class='forumrowHighlight' ><img src='Images/plus.gif'>{版块名称}<b>({子版个数})</b></td>"
        BoardTemp = BoardTemp & "<td height='22' class='forumrowHighlight' ><INPUT TYPE='hidden' name='BoardID' value='{版块ID}'></td>"
        BoardTemp = BoardTemp & "</tr>"

        ' Each sub-board row is its own form, so its Set button submits only that row's BoardID
        ' and ClassID.
        ChildBoardTemp = "<form METHOD=POST ACTION='?action=BoardSeting'><tr align=left> "
        ChildBoardTemp = ChildBoardTemp & "<td height='22' class='Forumrow'>&nbsp;&nbsp;<img src='Images/nofollow.gif' >&nbsp;{版块名称}<INPUT TYPE='hidden' name='BoardID' value='{版块ID}'> "
        ChildBoardTemp = ChildBoardTemp & "</td>"
        ChildBoardTemp = ChildBoardTemp & "<td height='22' class='Forumrow'><select size='1' name='ClassID'>{用户组}</select>&nbsp;<input type=submit name=submit value='设置'>  </td>"
        ChildBoardTemp = ChildBoardTemp & "</tr></form>"

        ' The "{选中}" placeholder becomes "selected" or empty text, depending on the sub-board's
        ' current class.
        ClassTemp = "<option value='{值}' {选中}>{用户组名}</option>"

        ' Class rows give the option value in column 0, the display name in column 1 and a
        ' "ClassID" column used for matching.
        ClassRowV = BBS.Admin_BoardClassSetting()
        BoardRowV = BBS.Admin_Board().Select()
        BoardRowV_Length = BoardRowV.Length - 1

        For i = 0 To BoardRowV_Length
            ' Queries once per top-level board to get its sub-boards.
            ChildBoardRowV = BBS.Admin_Board(BoardRowV(i)(0)).Select()
            ChildBoardRows = ""
            ChildBoardRowV_Length = ChildBoardRowV.Length - 1
            For s = 0 To ChildBoardRowV_Length
                ClassOptions = ""
                ClassRowV_Length = ClassRowV.Length - 1
                For y = 0 To ClassRowV_Length
                    ClassRow = Replace(ClassTemp, "{值}", ClassRowV(y)(0))
                    ClassRow = Replace(ClassRow, "{用户组名}", ClassRowV(y)(1))

                    ' If a sub-board's ClassID is 2, only the option whose ClassID is 2 is marked
                    ' as selected.
                    If ClassRowV(y)("ClassID") = ChildBoardRowV(s)("ClassID") Then
                        ClassRow = Replace(ClassRow, "{选中}", "selected")
                    Else
                        ClassRow = Replace(ClassRow, "{选中}", "")
                    End If
                    ClassOptions = ClassOptions & ClassRow & vbCrLf
                Next
                ChildBoardRow = Replace(ChildBoardTemp, "{版块名称}", ChildBoardRowV(s)(1))
                ChildBoardRow = Replace(ChildBoardRow, "{版块ID}", ChildBoardRowV(s)(0))
                ChildBoardRow = Replace(ChildBoardRow, "{用户组}", ClassOptions)
                ChildBoardRows = ChildBoardRows & ChildBoardRow
            Next
            BoardRow = Replace(BoardTemp, "{版块ID}", BoardRowV(i)(0))
            BoardRow = Replace(BoardRow, "{版块名称}", BoardRowV(i)(1))
            ' Column 2 of a top-level board row is its sub-board count.
            BoardRow = Replace(BoardRow, "{子版个数}", BoardRowV(i)(2))
            BoardRows = BoardRows & BoardRow & ChildBoardRows
        Next

        ' The function's return value is the header row, then each board row followed by its
        ' sub-board rows, then the closing tag.
        BoardSetting = Temp & BoardRows & "</table>"

    End Function

End Class
End Namespace
