Imports System.Data

Namespace Components.SqlDmo

''' <summary>
''' 站点的小工具（登录页、注册页用）：站点设置（表 SiteInfo）、用户的单个字段、执行 SQL、日期格式、
''' 系统短信。项目引用了 ObvoTor.Forum.Components.SqlDmo（见 ObvoTorForum.vbproj），各页都能直接写 Pubsql。
''' </summary>
Public Class Pubsql

    ''' <summary>站点设置 SiteInfo.InfoValue（如 "site_regclose"、"site_LoginScore"、"Webname"）；没有这一项时为 Nothing。</summary>
    Public Function GetSiteInfo(ByVal InfoName As String) As String
        Dim db As New Data.SqlDatabase
        db("@InfoName", SqlDbType.NVarChar) = InfoName
        ' When several rows share the same InfoName, ordering by ID makes the lowest ID win.
        Dim Value As Object = db.ExecuteScalar("Select Top 1 InfoValue From SiteInfo Where InfoName=@InfoName Order By ID")
        db.Dispose()
        ' A missing row and a NULL InfoValue both come back as Nothing.
        If Value Is Nothing OrElse IsDBNull(Value) Then Return Nothing
        Return CStr(Value)
    End Function

    ''' <summary>
    ''' 用户 UserID 的一个字段（如 "user_type"、"LastLoginTime"、"LastLoginIP"）；没有这个用户或值为 NULL 时为 DBNull。
    ''' </summary>
    Public Function GetUserInfo(ByVal ColumnName As String, ByVal UserID As Object) As Object
        Dim db As New Data.SqlDatabase
        ' CInt throws if UserID cannot be converted to an integer; a string "12" becomes 12.
        db("@UserID", SqlDbType.Int) = CInt(UserID)
        Dim Value As Object = db.ExecuteScalar("Select Top 1 [" & ColumnName & "] From UserData Where UserID=@UserID")
        db.Dispose()
        ' A missing user and a NULL column both come back as DBNull, so callers can handle the two
        ' cases the same way.
        If Value Is Nothing Then Return DBNull.Value
        Return Value
    End Function

    ''' <summary>执行一条 SQL，返回受影响的行数。</summary>
    Public Function SQLExeSql(ByVal SQL As String) As Integer
        Dim db As New Data.SqlDatabase
        Try
            Return db.ExecuteUpdate(SQL)
        Finally
            db.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' 日期写成 "yyyy-MM-dd"（各页只要 FormatType 2）。不是日期（Nothing、空串、无法识别的文字）时为 ""。
    ''' </summary>
    Public Function Format_Time(ByVal Value As Object, ByVal FormatType As Integer) As String
        Dim D As Date
        ' FormatType is not read, so every call yields yyyy-MM-dd.
        If TypeOf Value Is Date Then
            D = CDate(Value)
        ElseIf Not Date.TryParse(CStr(Value), D) Then
            Return ""
        End If
        Return D.ToString("yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' 给用户 UserID 发一条系统短信（UserMessage），发信人：MessageType 1 为 "系统公告"，其他为 "系统管理员"；
    ''' 然后更新该用户的未读短信数（UserData.MessageCount）。没有这个用户时不发。
    ''' </summary>
    Public Sub SendSiteMessage(ByVal UserID As Object, ByVal MessageType As Integer, ByVal Title As String, ByVal Content As String)
        Dim db As New Data.SqlDatabase
        Try
            db("@UserID", SqlDbType.Int) = CInt(UserID)
            Dim Name As Object = db.ExecuteScalar("Select UserName From UserData Where UserID=@UserID")
            ' An unknown user or a NULL name exits without writing anything; Finally still
            ' disposes db.
            If Name Is Nothing OrElse IsDBNull(Name) Then Exit Sub
            Dim SendFrom As String = "系统管理员"
            If MessageType = 1 Then SendFrom = "系统公告"
            db("@SendFrom", SqlDbType.NVarChar) = SendFrom
            db("@SendTo", SqlDbType.NVarChar) = CStr(Name)
            db("@Title", SqlDbType.NVarChar) = Title
            db("@Content", SqlDbType.NText) = Content
            db("@SendTime", SqlDbType.DateTime) = Now()
            db("@MessageSize", SqlDbType.Int) = Model.Text.Length(Content)
            db.ExecuteUpdate("Insert Into UserMessage (SendFrom, SendTo, Title, Content, SendTime, MessageSize, ReadYN, isDeleted, IP, MISDELETED) " & _
                "Values (@SendFrom, @SendTo, @Title, @Content, @SendTime, @MessageSize, 0, 0, '255.255.255.255', 0)")
            ' The recipient name and user id are set again before the second statement, so it does
            ' not depend on parameters surviving the insert.
            db("@SendTo", SqlDbType.NVarChar) = CStr(Name)
            db("@UserID", SqlDbType.Int) = CInt(UserID)
            ' MessageCount is recounted from unread, undeleted rows sent to that name rather than
            ' incremented, so it includes the message just inserted.
            db.ExecuteUpdate("Update UserData Set MessageCount=(Select Count(*) From UserMessage Where SendTo=@SendTo And ReadYN=0 And isDeleted=0) Where UserID=@UserID")
        Finally
            db.Dispose()
        End Try
    End Sub

End Class
End Namespace
