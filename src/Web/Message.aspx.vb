Namespace Web
Public Class Message
    Inherits System.Web.UI.Page

    Private designerPlaceholderDeclaration As System.Object
    Public HTML As String
    ''' <summary>
    ''' Num picks which section Main renders (1–3 box list, 4 compose form, 5 single message, 6 send
    ''' result), while BoxType is the box number passed to MessageCount and MessageList. Delete
    ''' actions leave both at 0 because they redirect before Main runs.
    ''' </summary>
    Dim BoxType, Num As Integer
    Dim Action, ActStr, Where, DelAction As String
    Dim BBS As New ObvoTor.Forum.Components.Publics
    Dim UserName As String

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 该方法调用是 Web 窗体设计器所必需的
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '在此处放置初始化页的用户代码
        Action = Request.QueryString("Action")
        BBS.BoardID = 0
        BBS.Stats = "短消息"
        ' The member name has single quotes, "--" and semicolons removed. It is then passed as the
        ' owner to every message count, list, view, delete and send call below.
        UserName = Replace(BBS.MemberName, "'", "")
        UserName = Replace(UserName, "--", "")
        UserName = Replace(UserName, ";", "")

        ' An unknown or missing Action falls to Case Else and shows the inbox, so a bare
        ' Message.aspx is the inbox view.
        Select Case Action
            Case "Inbox"
                ActStr = "收件箱"
                Num = 1
                BoxType = 1
                DelAction = "DelInbox"
            Case "Outbox"
                ActStr = "发件箱"
                Num = 2
                BoxType = 2
                DelAction = "DelOutbox"
            Case "Delbox"
                ActStr = "垃圾箱"
                Num = 3
                BoxType = 3
                DelAction = "Del"
            Case "Send"
                ActStr = "发短信"
                Num = 4
            Case "View"
                ActStr = "查看短信"
                Num = 5
            ' These three cases delete, then redirect and end the response, so the header, Main
            ' and footer below are not built for them.
            Case "DelInbox"
                DelInbox()
            Case "DelOutbox"
                DelOutbox()
            Case "Del"
                DelDelbox()
            Case "SendMessage"
                Num = 6
                ActStr = "发短信"
            Case Else
                ActStr = "收件箱"
                Num = 1
                BoxType = 1
                DelAction = "DelInbox"
        End Select
        BBS.Action = ActStr
        BBS.Nav()
        HTML = BBS.Head()
        HTML = HTML & Main() & BBS.Footer()
        BBS.Dispose()
    End Sub

    Private Function Main() As String
        Dim TempStr, NavBar, MiddleContent As String
        ' A request without a found user is sent to numbered error 9 before any template is read.
        If BBS.FoundUser = False Then
            BBS.GoToErr(9)
        End If

        ' NavBar is read from the Main page's templates, so PageName must be switched back to
        ' Message before the message templates are read.
        BBS.Template.PageName = "Main"
        NavBar = BBS.Template.ReadTemplate("控制面版导航")
        BBS.Template.PageName = "Message"
        TempStr = BBS.Template.ReadTemplate("短信部分")
        TempStr = Replace(TempStr, "{控制面版导航}", NavBar)
        TempStr = Replace(TempStr, "{论坛名称}", BBS.BBSName)
        TempStr = Replace(TempStr, "{页面名称}", BBS.Stats)
        TempStr = Replace(TempStr, "{动作名称}", BBS.Action)
        Select Case Num
            Case 1, 2, 3
                MiddleContent = View()
            Case 4
                MiddleContent = SendMsg()
            Case 5
                MiddleContent = ViewMsg()
            ' Case 6 replaces the whole assembled page with the prompt text returned by
            ' SendMessage instead of filling MiddleContent, which stays unassigned.
            Case 6
                TempStr = SendMessage()
        End Select
        TempStr = Replace(TempStr, "{中间内容}", MiddleContent)
        Return TempStr
    End Function
    Private Function View() As String
        Dim TempStr, RowModel, ListStr, RowStr, PageNumHTMLCode As String
        Dim TotalNum, i As Integer
        Dim Temp As String
        Dim CurrentData() As System.Data.DataRow
        TempStr = BBS.Template.ReadTemplate("短信例表")
        RowModel = BBS.Template.ReadTemplate("循环短信例表")
        Dim PageStr As String
        PageStr = Request.QueryString("Page")
        ' A missing or non-numeric Page parameter falls back to page 1, and ten messages are
        ' listed per page.
        If ObvoTor.Forum.Model.Text.IsNumeric(PageStr) Then
            BBS.Pages.PageIndex = CInt(PageStr)
        Else
            BBS.Pages.PageIndex = 1
        End If
        BBS.Pages.PageSize = 10
        BBS.Pages.PageJs = "Pages"
        ' The total count becomes RecordCount for the pager, while MessageList is given the page
        ' index and size to fetch one page of rows.
        TotalNum = BBS.MessageCount(UserName, BoxType)
        BBS.Pages.RecordCount = TotalNum

        '读取分页记录代码

        '调用分页存储过程
        CurrentData = BBS.MessageList(UserName, BoxType, BBS.Pages.PageIndex, BBS.Pages.PageSize)
        If TotalNum > 0 And CurrentData.Length > 0 Then

            ' Each row is read by column position: 0 is the message ID, 1 the sender, 2 the title
            ' and 3 the send time. Only the title is HTML-encoded, and a row whose column 4 is 0
            ' gets a bold title.
            For i = 0 To CurrentData.Length - 1
                Temp = ObvoTor.Forum.Model.Text.HTMLEnCode(CurrentData(i)(2))
                If CurrentData(i)(4) = 0 Then Temp = "<b>" & Temp & "</b>"
                RowStr = Replace(RowModel, "{短信标题}", Temp)
                RowStr = Replace(RowStr, "{短信ID}", CurrentData(i)(0))
                RowStr = Replace(RowStr, "{发送者}", CurrentData(i)(1))
                RowStr = Replace(RowStr, "{发送时间}", CurrentData(i)(3))
                ListStr = ListStr & RowStr
            Next
        End If

        '取查询结果的分页代码
        PageNumHTMLCode = ""
        ' The pager markup is produced only when there is at least one message; otherwise {翻页}
        ' becomes empty.
        If TotalNum > 0 Then PageNumHTMLCode = BBS.Pages.ShowPage()
        ' {删除动作} receives the delete action name that Page_Load set for the current box.
        TempStr = Replace(TempStr, "{删除动作}", DelAction)
        TempStr = Replace(TempStr, "{循环短信例表}", ListStr)
        TempStr = Replace(TempStr, "{翻页}", PageNumHTMLCode)
        Return TempStr
    End Function
    '发送短信
    Private Function SendMsg() As String
        Dim TempStr, SendTo, ReTitle As String
        SendTo = Request.QueryString("SendTo")
        ReTitle = Request.QueryString("ReTitle")
        ' A reply title gets a "Re:" prefix, so ReTitle=Hello becomes "Re:Hello". Both query
        ' values are HTML-encoded before they enter the form template.
        If ReTitle <> "" Then ReTitle = "Re:" & ReTitle
        TempStr = BBS.Template.ReadTemplate("发送短信")
        TempStr = Replace(TempStr, "{短信标题}", Server.HtmlEncode(ReTitle))
        TempStr = Replace(TempStr, "{接收者}", Server.HtmlEncode(SendTo))
        SendMsg = TempStr
    End Function
    '查看短信
    Private Function ViewMsg() As String
        Dim TempStr, TempStr1, TempStr2, TempStr3, SendFrom, SendTo, SendTime As String
        Dim Content, Title As String
        Dim MessageID As Integer
        Dim CurrentData() As System.Data.DataRow
        ' A missing or non-numeric ID leaves MessageID at 0, and that value is still passed to
        ' MessageView.
        If ObvoTor.Forum.Model.Text.IsNumeric(Request.QueryString("ID")) Then MessageID = CLng(Request.QueryString("ID"))
        TempStr = BBS.Template.ReadTemplate("短信内容")
        CurrentData = BBS.MessageView(UserName, MessageID)
        ' The first column of the first returned row acts as a status flag, and a value of 1 leads
        ' to error 39. Title and content are HTML-encoded, while sender, recipient and time are
        ' inserted as stored.
        If CurrentData(0).Item(0) = 1 Then BBS.GoToErr(39)
        Title = ObvoTor.Forum.Model.Text.HTMLEnCode(CurrentData(0).Item("Title"))
        Content = ObvoTor.Forum.Model.Text.HTMLEnCode(CurrentData(0).Item("Content"))
        SendFrom = CurrentData(0).Item("SendFrom")
        SendTime = CurrentData(0).Item("SendTime")
        SendTo = CurrentData(0).Item("SendTo")
        TempStr = Replace(TempStr, "{短信标题}", Title)
        TempStr = Replace(TempStr, "{发送者}", SendFrom)
        TempStr = Replace(TempStr, "{接收者}", SendTo)
        TempStr = Replace(TempStr, "{发送时间}", SendTime)
        TempStr = Replace(TempStr, "{内容}", Content)
        ViewMsg = TempStr
    End Function
    Private Sub DelInbox()
        Dim ID As String
        ' Only a post whose submit value is 删除 reads DelID. Quotes, spaces, semicolons and "--"
        ' are stripped from it, so "12, 15" becomes "12,15". An empty result gives error 70, and
        ' otherwise MessageDel is called with last argument 0.
        If Request.Form("submit") = "删除" Then
            ID = Replace(Replace(Request.Form("DelID"), "'", ""), " ", "")
            ID = Replace(ID, ";", "")
            ID = Replace(ID, "--", "")
            If ID = "" Then BBS.GoToErr(70)
            BBS.MessageDel(UserName, ID, 1, 0)
        Else
            ' Any other submit value calls MessageDel with last argument 1, without reading DelID.
            BBS.MessageDel(UserName, ID, 1, 1)
        End If
        BBS.Dispose()
        ' Redirecting to the bare Message.aspx lands on the inbox through Page_Load's Case Else.
        Response.Redirect("Message.aspx")
        Response.End()
    End Sub
    Private Sub DelOutbox()
        Dim ID As String
        If Request.Form("submit") = "删除" Then
            ID = Replace(Replace(Request.Form("DelID"), "'", ""), " ", "")
            ID = Replace(ID, ";", "")
            ID = Replace(ID, "--", "")
            If ID = "" Then BBS.GoToErr(70)

            BBS.MessageDel(UserName, ID, 2, 0)
        Else
            BBS.MessageDel(UserName, ID, 2, 1)
        End If
        BBS.Dispose()
        Response.Redirect("Message.aspx?action=Outbox")
        Response.End()
    End Sub
    Private Sub DelDelbox()
        Dim ID As String
        Dim i As Integer
        If Request.Form("submit") = "删除" Then
            ID = Replace(Replace(Request.Form("DelID"), "'", ""), " ", "")
            ID = Replace(ID, ";", "")
            ID = Replace(ID, "--", "")
            If ID = "" Then BBS.GoToErr(70)
            BBS.MessageDel(UserName, ID, 3, 0)
        Else
            BBS.MessageDel(UserName, ID, 3, 1)
        End If
        BBS.Dispose()
        Response.Redirect("Message.aspx?action=Delbox")
        Response.End()
    End Sub
    Private Function SendMessage() As String
        ' Sending is refused with error 27 when class setting 10 is 0.
        If CInt(BBS.ClassSetting(10)) = 0 Then BBS.GoToErr(27)
        Dim i, MessageSize, FoundErr As Integer
        Dim SendTo, Title, Content As String
        Dim SendToArray() As String
        Dim Temp As String
        SendTo = Request.Form("SendTo")
        Title = Request.Form("Title")
        Content = Request.Form("Content")
        ' Empty fields give error 40. Titles over 25 and contents over 150, as counted by
        ' Text.Length, give errors 41 and 42.
        If Title = "" Or SendTo = "" Or Content = "" Then BBS.GoToErr(40)
        If ObvoTor.Forum.Model.Text.Length(Title) > 25 Then BBS.GoToErr(41)
        If ObvoTor.Forum.Model.Text.Length(Content) > 150 Then BBS.GoToErr(42)
        SendToArray = Split(SendTo, ",")
        MessageSize = ObvoTor.Forum.Model.Text.Length(Content)

        ' Recipients are the comma-separated names in SendTo, so "a,b,c" counts as three and gives
        ' error 43 when class setting 11 is below 3.
        If SendToArray.Length > CInt(BBS.ClassSetting(11)) Then BBS.GoToErr(43)
        ' Each recipient is stored by its own MessageUpdate call, in order. A return of 1 leads to
        ' error 44 after the earlier recipients have already been stored.
        For i = 0 To SendToArray.Length - 1
            FoundErr = BBS.MessageUpdate(UserName, SendToArray(i), Title, Content, MessageSize, BBS.UserIP)
            If FoundErr = 1 Then BBS.GoToErr(44)
        Next

        ' The success text is read from the Message templates before PageName switches to Main,
        ' where the 提示信息 prompt frame is read and filled.
        Temp = BBS.Template.ReadTemplate("成功发送短信")
        BBS.Template.PageName = "Main"
        Dim TempStr As String
        TempStr = BBS.Template.ReadTemplate("提示信息")
        TempStr = BBS.Template.ReadTemplate("提示信息")
        TempStr = Replace(TempStr, "{论坛名称}", BBS.BBSName)
        TempStr = Replace(TempStr, "{页面名称}", BBS.Stats)
        TempStr = Replace(TempStr, "{提示内容}", Temp)
        Return TempStr
    End Function

End Class
End Namespace
