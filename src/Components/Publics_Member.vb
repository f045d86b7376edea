Imports System.Data

Namespace Components

''' <summary>
''' 会员功能（投票、收藏夹、短消息）用到的数据。
''' 投票：BBSVote 每个调查一行（TopicID，VoteItem 选项 "a|b|c"，VoteNums 票数 "0|0|0"，VoteType 1 为多选，
''' VoteCount 总票数），BBSVoteUser 每个投票的会员一行（VoteOption 为所投选项的序号，从 1 起，多个用逗号隔开）。
''' 短消息：isDeleted 为收信人的删除状态，MISDELETED 为发信人的删除状态，0 在收件箱/发件箱，1 在垃圾箱，
''' 2 已彻底删除；双方都彻底删除后删去这一行。
''' </summary>
Partial Public Class Publics

#Region "投票"
    ''' <summary>
    ''' 投票前的检查，一行：0 为 1 没有这个调查，16 已经投过票，0 可以投票；1 各选项票数 "a|b|c"，2 多选标志（1 多选）。
    ''' </summary>
    Public Function Vote(ByVal UserName As String, ByVal TopicID As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        Dim Rows As DataRow()
        db("@TopicID", SqlDbType.Int) = TopicID
        ' Column 0 is the literal 0, the "may vote" code, so on success the returned row already
        ' has the same three-column shape as the OneRow results below. Top 1 with Order By ID
        ' takes the earliest BBSVote row if a topic has several.
        Rows = db.GetDataRow("Select Top 1 0, VoteNums, VoteType From BBSVote Where TopicID=@TopicID Order By ID")
        If Rows.Length = 0 Then
            db.Dispose()
            ' A topic with no vote record gives code 1 with empty counts and a single-choice flag.
            Return OneRow(1, "", 0)
        End If
        ' @TopicID is assigned again before the second statement, as it is before every statement
        ' in this class.
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@UserName", SqlDbType.NVarChar) = UserName
        Dim Num As Object = db.ExecuteScalar("Select Count(*) From BBSVoteUser Where TopicID=@TopicID And UserName=@UserName")
        db.Dispose()
        ' Any existing BBSVoteUser row for this name and topic blocks voting with code 16,
        ' whatever options that row recorded.
        If IntOf(Num) > 0 Then
            Return OneRow(16, "", 0)
        End If
        Return Rows
    End Function

    ''' <summary>
    ''' 记下一次投票：VoteNums 为新的各选项票数，VoteOption 为所投选项的序号（从 1 起，逗号隔开），
    ''' UserNum 为所投的票数（加到调查和主题的票数上）。没有投中任何选项（UserNum 为 0）时不记。
    ''' </summary>
    Public Sub Vote(ByVal UserName As String, ByVal TopicID As String, ByVal VoteNums As String, ByVal VoteOption As String, ByVal UserNum As Integer)
        ' Nothing is recorded when UserNum is 0 or less, when TopicID is not numeric, or when the
        ' name is empty. Or evaluates all three tests every time.
        If UserNum <= 0 Or Not Model.Text.IsNumeric(TopicID) Or UserName = "" Then Exit Sub
        Dim db As New Data.SqlDatabase
        ' TopicID arrives as a string and is assigned to an Int parameter only after the IsNumeric
        ' check above.
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@UserName", SqlDbType.NVarChar) = UserName
        db("@VoteOption", SqlDbType.NVarChar) = VoteOption
        ' There are three writes in order: the voter row, the topic's vote record, then the topic
        ' row's VoteNum. Example: choosing options 1 and 3 in a multi-choice vote gives VoteOption
        ' "1,3" and UserNum 2, so VoteCount and VoteNum each rise by 2.
        db.ExecuteUpdate("Insert Into BBSVoteUser (TopicID, UserName, VoteOption, VoteTime) Values (@TopicID, @UserName, @VoteOption, GETDATE())")
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@VoteNums", SqlDbType.NVarChar) = VoteNums
        db("@UserNum", SqlDbType.Int) = UserNum
        ' VoteNums is replaced with the caller's string, already recomputed, while VoteCount is
        ' increased by UserNum in SQL.
        db.ExecuteUpdate("Update BBSVote Set VoteNums=@VoteNums, VoteCount=VoteCount+@UserNum Where TopicID=@TopicID")
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@UserNum", SqlDbType.Int) = UserNum
        db.ExecuteUpdate("Update BBSTopic Set VoteNum=VoteNum+@UserNum Where ID=@TopicID")
        db.Dispose()
    End Sub

    ''' <summary>参与投票的会员，按投票先后：0 所投选项的序号（从 1 起，逗号隔开），1 用户名。</summary>
    Public Function Vote(ByVal TopicID As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        db("@TopicID", SqlDbType.Int) = TopicID
        ' Order By ID returns voters in the order their rows were inserted.
        Dim Rows As DataRow() = db.GetDataRow("Select VoteOption, UserName From BBSVoteUser Where TopicID=@TopicID Order By ID")
        db.Dispose()
        Return Rows
    End Function
#End Region

#Region "收藏夹"
    ''' <summary>把主题加入收藏夹：0 成功，1 已经收藏过，2 没有这个主题。</summary>
    Public Function FavListAdd(ByVal UserName As String, ByVal BoardID As Integer, ByVal TopicID As Integer) As Integer
        Dim db As New Data.SqlDatabase
        db("@TopicID", SqlDbType.Int) = TopicID
        ' The topic is looked up by ID alone, so it is found no matter which board it is in.
        Dim Topic As DataRow() = db.GetDataRow("Select Top 1 Title, BoardID From BBSTopic Where ID=@TopicID")
        If Topic.Length = 0 Then
            db.Dispose()
            Return 2
        End If
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@UserName", SqlDbType.NVarChar) = UserName
        ' The duplicate test is on user plus topic. A second add returns 1 before anything is
        ' inserted.
        If IntOf(db.ExecuteScalar("Select Count(*) From FavList Where UserName=@UserName And TopicID=@TopicID")) > 0 Then
            db.Dispose()
            Return 1
        End If
        db("@UserName", SqlDbType.NVarChar) = UserName
        ' The stored board ID and title come from the topic row read above, not from the
        ' arguments. TopicSet_MoveTopic later rewrites FavList.BoardID when a topic moves.
        db("@BoardID", SqlDbType.Int) = Topic(0)(1)
        db("@TopicID", SqlDbType.Int) = TopicID
        db("@Title", SqlDbType.NVarChar) = Topic(0)(0)
        db.ExecuteUpdate("Insert Into FavList (UserName, BoardID, TopicID, Title, AddTime) Values (@UserName, @BoardID, @TopicID, @Title, GETDATE())")
        db.Dispose()
        Return 0
    End Function

    ''' <summary>会员收藏的主题数。</summary>
    Public Function FavListCount(ByVal UserName As String) As Integer
        Dim db As New Data.SqlDatabase
        db("@UserName", SqlDbType.NVarChar) = UserName
        Dim Num As Object = db.ExecuteScalar("Select Count(*) From FavList Where UserName=@UserName")
        db.Dispose()
        Return IntOf(Num)
    End Function

    ''' <summary>
    ''' 第 PageIndex 页的收藏（新的在前）：0 收藏ID，1 标题（已作 HTML 编码），2 版块ID，3 主题ID，4 收藏时间。
    ''' </summary>
    Public Function FavListData(ByVal UserName As String, ByVal PageIndex As Integer, ByVal PageSize As Integer) As DataRow()
        If PageIndex < 1 Then PageIndex = 1
        ' A PageSize below 1 becomes 20, so the Top count below is never zero or negative.
        If PageSize < 1 Then PageSize = 20
        Dim db As New Data.SqlDatabase
        db("@UserName", SqlDbType.NVarChar) = UserName
        ' The first PageIndex*PageSize favourites, newest FavID first, are fetched and then passed
        ' to PageRows with the page number and size.
        Dim Rows As DataRow() = db.GetDataRow("Select Top " & (PageIndex * PageSize) & " FavID, Title, BoardID, TopicID, AddTime From FavList Where UserName=@UserName Order By FavID Desc")
        db.Dispose()
        Rows = PageRows(Rows, PageIndex, PageSize)
        Dim Row As DataRow
        For Each Row In Rows
            ' Encoding runs after paging, so only the rows being returned are changed. Only the
            ' values in the returned rows change, not the stored titles.
            Row(1) = Model.Text.HTMLEnCode(Row(1))
        Next
        Return Rows
    End Function

    ''' <summary>删除收藏（收藏ID用逗号隔开），只删当前会员自己的。</summary>
    Public Sub FavListDel(ByVal IDList As String)
        ' NumericIDList keeps only short numeric IDs. If nothing is left, the method returns
        ' without opening a database.
        Dim IDs As String = NumericIDList(IDList)
        If IDs = "" Then Exit Sub
        Dim db As New Data.SqlDatabase
        db("@UserName", SqlDbType.NVarChar) = MemberName
        ' The UserName condition limits the delete to rows owned by MemberName, even when the list
        ' contains IDs of other members' favourites.
        db.ExecuteUpdate("Delete From FavList Where UserName=@UserName And FavID In (" & IDs & ")")
        db.Dispose()
    End Sub
#End Region

#Region "短消息"
    ''' <summary>信箱里的短信数。BoxType：1 收件箱，2 发件箱，3 垃圾箱。</summary>
    Public Function MessageCount(ByVal UserName As String, ByVal BoxType As Integer) As Integer
        Dim db As New Data.SqlDatabase
        db("@UserName", SqlDbType.NVarChar) = UserName
        ' The box condition comes from MessageBoxWhere, the same text MessageList uses, so counts
        ' and lists agree.
        Dim Num As Object = db.ExecuteScalar("Select Count(*) From UserMessage Where " & MessageBoxWhere(BoxType))
        db.Dispose()
        Return IntOf(Num)
    End Function

    ''' <summary>
    ''' 第 PageIndex 页的短信（新的在前）：0 ID，1 对方（收件箱为发信人，发件箱为收信人），2 标题，3 发送时间，
    ''' 4 已读标志（0 未读；自己发出的算已读）。BoxType：1 收件箱，2 发件箱，3 垃圾箱。
    ''' </summary>
    Public Function MessageList(ByVal UserName As String, ByVal BoxType As Integer, ByVal PageIndex As Integer, ByVal PageSize As Integer) As DataRow()
        If PageIndex < 1 Then PageIndex = 1
        If PageSize < 1 Then PageSize = 10
        ' The fourth selected column is the read flag. The Top count follows the same page
        ' arithmetic as the other list methods.
        Dim SQL As String = "Select Top " & (PageIndex * PageSize) & " ID, "
        Select Case BoxType
            Case 2
                ' In the outbox the other party is the recipient, and the read flag is the
                ' constant 1.
                SQL &= "SendTo, Title, SendTime, 1"
            Case 3
                ' The trash box holds both received and sent messages. The Case expressions check
                ' whether the row is a received message in the trash; if so they show the sender
                ' and the real ReadYN, otherwise the recipient and 1.
                SQL &= "Case When SendTo=@UserName And isDeleted=1 Then SendFrom Else SendTo End, Title, SendTime, " & _
                       "Case When SendTo=@UserName And isDeleted=1 Then ReadYN Else 1 End"
            Case Else
                SQL &= "SendFrom, Title, SendTime, ReadYN"
        End Select
        ' ID Desc puts the newest message first. The Where text is shared with MessageCount.
        SQL &= " From UserMessage Where " & MessageBoxWhere(BoxType) & " Order By ID Desc"
        Dim db As New Data.SqlDatabase
        db("@UserName", SqlDbType.NVarChar) = UserName
        Dim Rows As DataRow() = db.GetDataRow(SQL)
        db.Dispose()
        Return PageRows(Rows, PageIndex, PageSize)
    End Function

    ''' <summary>
    ''' 查看一条短信（自己收到或发出、没有彻底删除的）：第 0 列为 1 时没有这条短信，0 时另有 Title、Content、
    ''' SendFrom、SendTime、SendTo 列。收信人查看时标为已读，并重算他的未读短信数（UserData.MessageCount）。
    ''' </summary>
    Public Function MessageView(ByVal UserName As String, ByVal ID As Integer) As DataRow()
        Dim db As New Data.SqlDatabase
        db("@ID", SqlDbType.Int) = ID
        db("@UserName", SqlDbType.NVarChar) = UserName
        ' A message is visible to its recipient while isDeleted is below 2, and to its sender
        ' while MISDELETED is below 2. That covers both the normal boxes and the trash, but not
        ' fully deleted messages.
        Dim Rows As DataRow() = db.GetDataRow("Select 0 As NotFound, Title, Content, SendFrom, SendTime, SendTo, ReadYN From UserMessage " & _
            "Where ID=@ID And ((SendTo=@UserName And isDeleted<2) Or (SendFrom=@UserName And MISDELETED<2))")
        ' An empty UserName also produces the not-found row, even when the query matched.
        If Rows.Length = 0 Or UserName = "" Then
            db.Dispose()
            Return OneRow(1, "", "", "", "", "")
        End If
        ' SendTo is compared without regard to case. Only the recipient of a still-unread message
        ' triggers the update, so a sender viewing a sent message, or a reread, changes nothing.
        If String.Compare(CStr(Rows(0)("SendTo")), UserName, True) = 0 And IntOf(Rows(0)("ReadYN")) = 0 Then
            db("@ID", SqlDbType.Int) = ID
            db.ExecuteUpdate("Update UserMessage Set ReadYN=1 Where ID=@ID")
            ' The unread count is recalculated right after the mark, so UserData.MessageCount
            ' drops by the message just opened.
            MessageCountUpdate(db, UserName)
        End If
        db.Dispose()
        Return Rows
    End Function

    ''' <summary>
    ''' 删除短信。IDList 为逗号隔开的短信ID，DelAll 为 1 时不看 IDList，删去这个信箱的全部短信。
    ''' 收件箱、发件箱的短信移到垃圾箱，垃圾箱的短信彻底删除。
    ''' </summary>
    Public Sub MessageDel(ByVal UserName As String, ByVal IDList As String, ByVal BoxType As Integer, ByVal DelAll As Integer)
        If UserName = "" Then Exit Sub
        Dim IDWhere As String = ""
        ' DelAll=1 leaves IDWhere empty, so each statement below covers the whole box.
        If DelAll <> 1 Then
            Dim IDs As String = NumericIDList(IDList)
            If IDs = "" Then Exit Sub
            IDWhere = " And ID In (" & IDs & ")"
        End If
        Dim db As New Data.SqlDatabase
        Select Case BoxType
            Case 1
                db("@UserName", SqlDbType.NVarChar) = UserName
                ' Only messages still in the inbox (isDeleted=0) move to the trash. Messages
                ' already in the trash are untouched.
                db.ExecuteUpdate("Update UserMessage Set isDeleted=1 Where SendTo=@UserName And isDeleted=0" & IDWhere)
            Case 2
                db("@UserName", SqlDbType.NVarChar) = UserName
                ' Sent messages are moved to the trash on the sender's side only, and the
                ' recipient's copy is unaffected.
                db.ExecuteUpdate("Update UserMessage Set MISDELETED=1 Where SendFrom=@UserName And MISDELETED=0" & IDWhere)
            Case 3
                db("@UserName", SqlDbType.NVarChar) = UserName
                ' Both trash statements run, so one call fully deletes the user's received and
                ' sent messages in the trash, limited to the same ID list.
                db.ExecuteUpdate("Update UserMessage Set isDeleted=2 Where SendTo=@UserName And isDeleted=1" & IDWhere)
                db("@UserName", SqlDbType.NVarChar) = UserName
                db.ExecuteUpdate("Update UserMessage Set MISDELETED=2 Where SendFrom=@UserName And MISDELETED=1" & IDWhere)
                ' 双方都已彻底删除的（系统短信等发信人不是会员的，收信人删了即可）删去。
                db.ExecuteUpdate("Delete From UserMessage Where isDeleted=2 And (MISDELETED=2 Or SendFrom Not In (Select UserName From UserData))")
            Case Else
                ' An unknown BoxType exits without any write or recount.
                db.Dispose()
                Exit Sub
        End Select
        ' The recount runs after every box, because moving inbox messages to the trash can change
        ' the unread total.
        MessageCountUpdate(db, UserName)
        db.Dispose()
    End Sub

    ''' <summary>
    ''' 发送一条短信给 SendTo：0 成功，1 没有这个用户。MessageSize 为内容的字节数。
    ''' </summary>
    Public Function MessageUpdate(ByVal UserName As String, ByVal SendTo As String, ByVal Title As String, ByVal Content As String, ByVal MessageSize As Integer, ByVal UserIP As String) As Integer
        Dim db As New Data.SqlDatabase
        ' The recipient name is trimmed before lookup, so surrounding spaces do not cause a "no
        ' such user" result.
        db("@SendTo", SqlDbType.NVarChar) = SendTo.Trim()
        Dim User As DataRow() = db.GetDataRow("Select Top 1 UserName From UserData Where UserName=@SendTo")
        If User.Length = 0 Then
            db.Dispose()
            Return 1
        End If
        ' The stored spelling replaces the typed name, so the SendTo column and the later recount
        ' use the name exactly as it appears in UserData.
        SendTo = CStr(User(0)(0))
        db("@SendFrom", SqlDbType.NVarChar) = UserName
        db("@SendTo", SqlDbType.NVarChar) = SendTo
        db("@Title", SqlDbType.NVarChar) = Title
        db("@Content", SqlDbType.NText) = Content
        db("@MessageSize", SqlDbType.Int) = MessageSize
        db("@IP", SqlDbType.NVarChar) = UserIP
        ' A new message starts unread, with both delete states at 0, so it appears in the
        ' recipient's inbox and the sender's outbox.
        db.ExecuteUpdate("Insert Into UserMessage (SendFrom, SendTo, Title, Content, SendTime, MessageSize, ReadYN, isDeleted, IP, MISDELETED) " & _
            "Values (@SendFrom, @SendTo, @Title, @Content, GETDATE(), @MessageSize, 0, 0, @IP, 0)")
        ' The unread count is recalculated for the recipient, not the sender.
        MessageCountUpdate(db, SendTo)
        db.Dispose()
        Return 0
    End Function

    ' 信箱的条件（用参数 @UserName）。
    Private Shared Function MessageBoxWhere(ByVal BoxType As Integer) As String
        ' The SQL text refers to @UserName, which each caller must set on its own db before
        ' running the statement.
        Select Case BoxType
            Case 2
                Return "SendFrom=@UserName And MISDELETED=0"
            Case 3
                Return "((SendTo=@UserName And isDeleted=1) Or (SendFrom=@UserName And MISDELETED=1))"
            Case Else
                Return "SendTo=@UserName And isDeleted=0"
        End Select
    End Function

    ' 重算会员的未读短信数（收件箱里未读的）。
    Private Shared Sub MessageCountUpdate(ByVal db As Data.SqlDatabase, ByVal UserName As String)
        db("@UserName", SqlDbType.NVarChar) = UserName
        ' Only inbox messages (isDeleted=0) with ReadYN=0 count, so unread messages moved to the
        ' trash no longer add to the total.
        db.ExecuteUpdate("Update UserData Set MessageCount=(Select Count(*) From UserMessage Where SendTo=@UserName And ReadYN=0 And isDeleted=0) Where UserName=@UserName")
    End Sub
#End Region

    ' 逗号隔开的ID中的数字，重新用逗号连起来；没有时为 ""。
    Private Shared Function NumericIDList(ByVal IDList As String) As String
        ' A Nothing list gives "", which every caller treats as "nothing to do".
        If IDList Is Nothing Then Return ""
        Dim Result As String = ""
        Dim ID As String
        For Each ID In Split(IDList, ",")
            ID = Trim(ID)
            ' The Len(ID) <= 9 limit keeps the value below the Integer maximum (999,999,999 is
            ' less than 2,147,483,647), so CInt cannot overflow.
            If Model.Text.IsNumeric(ID) And Len(ID) <= 9 Then
                If Result <> "" Then Result &= ","
                ' CInt and then CStr rewrite each accepted ID in plain form. For input " 12 ,007"
                ' each piece is trimmed, and if Model.Text.IsNumeric accepts it, "007" becomes
                ' "7", giving "12,7".
                Result &= CStr(CInt(ID))
            End If
        Next
        Return Result
    End Function

End Class
End Namespace
