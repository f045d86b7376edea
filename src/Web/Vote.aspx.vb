Namespace Web
Public Class Vote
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

    Dim BBS As New ObvoTor.Forum.Components.Publics
    Public HTML As String

    ''' <summary>
    ''' Action=Show renders the voter list into HTML. Any other value records a vote and redirects,
    ''' leaving HTML unset.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Request.QueryString("Action") = "Show" Then
            HTML = ShowVoteUser()
        Else
            SaveVote()
        End If

    End Sub
    ''' <summary>
    ''' Checks the login, board, topic ID, chosen option and class setting, then loads the member's
    ''' vote state for the topic. It adds one to each chosen option's count, saves the counts, the
    ''' chosen options and the number of choices, and redirects to the topic.
    ''' </summary>
    Private Sub SaveVote()
        Dim ID As Integer
        Dim VoteOption As String
        Dim VoteUser() As DataRow
        Dim MultiChoice As Integer
        Dim VoteNumArr() As String
        Dim VoteNumStr As String
        Dim VoteUserStr As String
        Dim VoteOptionArr() As String
        Dim UserNum As Integer
        Dim Count As Integer

        BBS.Action = "投票"
        BBS.Nav()

        If BBS.FoundUser = False Then
            BBS.GoToErr(9)
        End If

        If Not ObvoTor.Forum.Model.Text.IsNumeric(Request.Form("ID")) Or BBS.BoardID = 0 Then
            BBS.GoToErr(1)
        End If

        VoteOption = ObvoTor.Forum.Model.Text.CheckStr(Request.Form("Vote"))
        If VoteOption = "" Then
            BBS.GoToErr(15)
        End If

        ID = CInt(Request.Form("ID"))

        If CInt(BBS.ClassSetting(8)) = 0 Then
            BBS.GoToErr(17)
        End If

        ' The first row carries a status code in field 0 (16 and 1 are passed on to GoToErr), the
        ' pipe-separated counts in field 1 and the multi-choice flag in field 2.
        VoteUser = BBS.Vote(BBS.MemberName, ID)

        If VoteUser(0)(0) = 16 Then
            BBS.GoToErr(16)
        End If
        If VoteUser(0)(0) = 1 Then
            BBS.GoToErr(1)
        End If

        MultiChoice = CInt(VoteUser(0)(2))
        VoteNumArr = Split(VoteUser(0)(1), "|")
        UserNum = 0

        If MultiChoice = 0 Then

            ' With a single choice, VoteOption is an index starting at 0. With counts 3|5|0 and
            ' option 1, the string becomes 3|6|0 and VoteUserStr becomes the 1-based 2. An option
            ' that matches no index changes no count and leaves UserNum at 0.
            For Count = 0 To VoteNumArr.Length - 1

                If Count = CInt(VoteOption) Then
                    VoteNumArr(Count) = CInt(VoteNumArr(Count)) + 1
                    VoteUserStr = Count + 1
                    UserNum = 1
                End If
                VoteNumStr = VoteNumStr + VoteNumArr(Count) + "|"

            Next

            ' Removes the trailing pipe that the loop appends after the last count.
            VoteNumStr = Microsoft.VisualBasic.Left(VoteNumStr, Len(VoteNumStr) - 1)

        Else

            ' Multiple options arrive comma-separated. VoteUserStr collects 1-based numbers, each
            ' followed by a comma; for example 0,2 gives 1,3, which is trimmed to 1,3 after the
            ' loop.
            VoteOptionArr = Split(VoteOption, ",")

            For Count = 0 To UBound(VoteOptionArr)
                ' An option outside the poll is refused; one checked twice counts once.
                If CInt(VoteOptionArr(Count)) < 0 Or CInt(VoteOptionArr(Count)) > UBound(VoteNumArr) Then BBS.GoToErr(15)
                ' The leading comma lets the search match the first entry as well. After 0,0, the
                ' second 0 finds ,1, in ,1, and is skipped.
                If InStr("," & VoteUserStr, "," & CStr(CInt(VoteOptionArr(Count)) + 1) & ",") > 0 Then Continue For
                VoteNumArr(CInt(VoteOptionArr(Count))) = CInt(VoteNumArr(CInt(VoteOptionArr(Count)))) + 1
                VoteUserStr = VoteUserStr + CStr(CInt(VoteOptionArr(Count)) + 1) + ","
                UserNum = UserNum + 1
            Next

            VoteNumStr = Join(VoteNumArr, "|")
            VoteUserStr = Microsoft.VisualBasic.Left(VoteUserStr, Len(VoteUserStr) - 1)

        End If

        ' Saves the new count string, the chosen option numbers and UserNum, the number of options
        ' counted.
        BBS.Vote(BBS.MemberName, CStr(ID), VoteNumStr, VoteUserStr, UserNum)

        BBS.Dispose()

        Response.Redirect("BBSDisp.aspx?BoardID=" & BBS.BoardID & "&ID=" & ID)


    End Sub

    ''' <summary>
    ''' Lists who voted: each row puts its field 1 into {用户名} and its field 0 into {投票选项} in the
    ''' looping template. The joined rows fill the voter block, which is appended after the Top
    ''' output.
    ''' </summary>
    Private Function ShowVoteUser() As String

        Dim ID As Integer
        Dim Count As Integer
        Dim Output As String
        Dim LoopStr As String
        Dim VoteUser() As DataRow
        Dim VoterList As String
        Dim Temp As String
        Dim NextTemp As String

        If Not ObvoTor.Forum.Model.Text.IsNumeric(Request.QueryString("ID")) Or BBS.BoardID = 0 Then
            BBS.GoToErr(1)
        End If

        ' The ID is read through CLng and then stored in an Integer.
        ID = CLng(Request.QueryString("ID"))

        ' SystemConfig runs before Top and before the BBSDisp templates are read.
        BBS.SystemConfig()

        Temp = BBS.Top()

        BBS.Template.PageName = "BBSDisp"
        VoterList = BBS.Template.ReadTemplate("参与投票会员")
        NextTemp = BBS.Template.ReadTemplate("循环参与投票会员")
        VoteUser = BBS.Vote(ID)
        For Count = 0 To VoteUser.Length - 1
            Output = Replace(NextTemp, "{用户名}", VoteUser(Count)(1))
            Output = Replace(Output, "{投票选项}", VoteUser(Count)(0))
            LoopStr = LoopStr + Output
        Next

        BBS.Stats = "查看投票会员"
        VoterList = Replace(VoterList, "{循环参与投票会员}", LoopStr)
        Temp = Temp + VoterList
        BBS.Dispose()

        ShowVoteUser = Temp

    End Function

End Class
End Namespace
