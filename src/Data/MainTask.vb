Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic

Namespace Data
    ''' <summary>
    ''' Data access of the admin centre (base class of Components.Admin_Publics).
    ''' Every value reaches the database as a parameter; the tables are described in
    ''' src/Database/ObvoTorForum.sql.
    ''' </summary>
    Public Class MainTask
        Implements IDisposable

        ''' <summary>
        ''' This is one SqlDatabase shared by every method of this object. Parameters added to it
        ''' wait until its next execute call, which sends and clears them, so each Db helper below
        ''' adds its parameters and executes in one step.
        ''' </summary>
        Private Db As New SqlDatabase

#Region "Private database helpers"

        ''' <summary>Adds the parameters; args are name/value pairs: "@Name", value, "@Other", value ...</summary>
        Private Sub AddParams(ByVal args() As Object)
            Dim i As Integer
            ' Walks args two at a time: even slots are names and odd slots are values. A trailing
            ' unpaired entry is left out because the loop stops at Length - 2. For "@A", 5, "@B",
            ' "x" it adds @A as Int 5 and @B as NVarChar "x".
            For i = 0 To args.Length - 2 Step 2
                Dim v As Object = args(i + 1)
                ' Nothing becomes an empty NVarChar rather than NULL, so text columns receive ""
                ' and not NULL.
                If v Is Nothing Then
                    Db(CStr(args(i)), SqlDbType.NVarChar) = ""
                ElseIf TypeOf v Is Integer Then
                    Db(CStr(args(i)), SqlDbType.Int) = v
                ElseIf TypeOf v Is Date Then
                    Db(CStr(args(i)), SqlDbType.DateTime) = v
                Else
                    Db(CStr(args(i)), SqlDbType.NVarChar) = v
                End If
            Next
        End Sub

        ''' <summary>Runs a statement and returns the rows affected.</summary>
        Protected Function DbExecute(ByVal sql As String, ByVal ParamArray args() As Object) As Integer
            ' Parameters are added just before the statement, so this execute carries exactly
            ' these pairs.
            AddParams(args)
            Return Db.ExecuteUpdate(sql)
        End Function

        ''' <summary>First column of the first row, or Nothing.</summary>
        Protected Function DbScalar(ByVal sql As String, ByVal ParamArray args() As Object) As Object
            AddParams(args)
            Dim o As Object = Db.ExecuteScalar(sql)
            ' Max over no rows yields NULL, which arrives as DBNull and is turned into Nothing,
            ' the same result as no row at all, so callers test only one empty case.
            If IsDBNull(o) Then Return Nothing
            Return o
        End Function

        ''' <summary>Runs a query into a DataTable.</summary>
        Protected Function DbTable(ByVal sql As String, ByVal ParamArray args() As Object) As DataTable
            AddParams(args)
            Return Db.ExecuteTable(sql)
        End Function

        ''' <summary>Runs a query into an array of rows (in query order).</summary>
        Protected Function DbRows(ByVal sql As String, ByVal ParamArray args() As Object) As DataRow()
            ' args is passed on as the ParamArray array itself; Select() with no filter returns
            ' the rows in table order.
            Return DbTable(sql, args).Select()
        End Function

        ''' <summary>
        ''' Gives the text form of a column value: Nothing and DBNull both give "", so callers
        ''' compare with "" instead of testing for NULL.
        ''' </summary>
        Private Shared Function S(ByVal v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Return CStr(v)
        End Function

        ''' <summary>
        ''' This is a lenient integer conversion. Nothing, DBNull or blank text give 0; otherwise
        ''' Val reads the leading number, so "12abc" gives 12 and "abc" gives 0. CInt rounds "2.5"
        ''' to 2 (banker's rounding), and a value too large for Integer, such as "1e20", makes CInt
        ''' throw and is caught as 0.
        ''' </summary>
        Private Shared Function N(ByVal v As Object) As Integer
            If v Is Nothing OrElse IsDBNull(v) Then Return 0
            Dim t As String = Trim(CStr(v))
            If t = "" Then Return 0
            Try
                Return CInt(Val(t))
            Catch
                Return 0
            End Try
        End Function

#End Region

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            ' Closes any readers still open on Db and drops its pending parameters.
            Db.Dispose()
        End Sub

#Region "System config and log"

        ''' <summary>The SysConfig row (BBSName, BBSLogo, Copyright, IsOpen, BadWords, MainTemplateID, counters...).</summary>
        Public Function SysConfigData() As DataRow()
            ' Top 1 ordered by ID returns the lowest-ID row; an empty table gives an empty array.
            Return DbRows("Select Top 1 * From SysConfig Order By ID")
        End Function

        ''' <summary>Writes an admin-centre log entry (LogType 2).</summary>
        Public Sub Admin_InsertLog(ByVal AdminName As String, ByVal Content As String, ByVal IP As String)
            ' LogType 2 and BoardID 0 are fixed here, and AddTime comes from the database server's
            ' clock.
            DbExecute("Insert Into SystemLog(LogContent,AddTime,BoardID,UserName,LogType,LogIP) Values(@Content,GETDATE(),0,@UserName,2,@IP)", _
                "@Content", S(Content), "@UserName", S(AdminName), "@IP", S(IP))
        End Sub

        ''' <summary>Number of log entries of a type.</summary>
        Public Function Admin_SystemLog(ByVal LogType As Integer) As Integer
            ' Count(*) is never NULL, so N only unboxes the count.
            Return N(DbScalar("Select Count(*) From SystemLog Where LogType=@LogType", "@LogType", LogType))
        End Function

        ''' <summary>One page of log entries, newest first: 0 ID, 1 LogContent, 2 AddTime, 3 BoardID, 4 UserName, 5 LogType, 6 LogIP.</summary>
        Public Function Admin_SystemLog(ByVal LogType As Integer, ByVal PageIndex As Integer, ByVal PageSize As Integer) As DataRow()
            ' Pages are 1-based; any value of 0 or less is treated as page 1.
            If PageIndex < 1 Then PageIndex = 1
            ' Paging is done in memory: the query fetches the newest PageIndex * PageSize rows,
            ' and the first (PageIndex - 1) * PageSize of them are skipped. For page 3 of size 20
            ' that is Top 60, skip 40, returning rows 40 to 59. With only 45 matching rows, rows
            ' 40 to 44 come back; a page past the end gives an empty array.
            Dim topN As Integer = PageIndex * PageSize
            ' Only topN, an Integer computed here, is concatenated into the SQL; LogType still
            ' goes as a parameter.
            Dim dt As DataTable = DbTable("Select Top " & CStr(topN) & " ID,LogContent,AddTime,BoardID,UserName,LogType,LogIP From SystemLog Where LogType=@LogType Order By ID Desc", "@LogType", LogType)
            Dim all() As DataRow = dt.Select()
            Dim skip As Integer = (PageIndex - 1) * PageSize
            Dim result As New List(Of DataRow)
            Dim i As Integer
            For i = skip To all.Length - 1
                result.Add(all(i))
            Next
            Return result.ToArray()
        End Function

        ''' <summary>Deletes the checked entries ("3,7,9"); entries of the last two days stay.</summary>
        Public Sub Admin_SystemLog_Del(ByVal IDs As String)
            Dim parts() As String = Split(IDs, ",")
            Dim names As New List(Of String)
            Dim args As New List(Of Object)
            Dim i As Integer
            For i = 0 To parts.Length - 1
                ' Parts of 10 or more characters are skipped, so at most 9 digits reach CInt.
                If Len(parts(i)) < 10 Then
                    names.Add("@ID" & CStr(names.Count))
                    ' args.Count \ 2 equals the number of names added before this one, so the
                    ' value names match the placeholders. For "3,7,9" the placeholders are
                    ' @ID0,@ID1,@ID2 with the values 3, 7 and 9.
                    args.Add("@ID" & CStr(args.Count \ 2))
                    args.Add(CInt(parts(i)))
                End If
            Next
            ' With no usable IDs no statement runs, which also keeps an empty In () out of the
            ' SQL.
            If names.Count = 0 Then Exit Sub
            ' The DATEDIFF guard keeps entries fewer than 48 hour boundaries old even when they
            ' are checked, so fewer rows can be deleted than IDs given.
            DbExecute("Delete From SystemLog Where ID In (" & String.Join(",", names.ToArray()) & ") And DATEDIFF(hh, AddTime, GETDATE()) >= 48", args.ToArray())
        End Sub

        ''' <summary>Deletes every entry older than two days.</summary>
        Public Sub Admin_SystemLog_Del()
            ' The same 48-hour rule as the checked delete, applied to the whole table.
            DbExecute("Delete From SystemLog Where DATEDIFF(hh, AddTime, GETDATE()) >= 48")
        End Sub

#End Region

#Region "Boards"

        ''' <summary>Categories: BoardID, BoardName, Child (number of sub-boards).</summary>
        Public Function Admin_Board() As DataTable
            ' Categories are the boards with ParentID 0. Child is a correlated count of the boards
            ' naming each one as parent, and BoardID breaks ties in OrderID.
            Return DbTable("Select A.BoardID, A.BoardName, (Select Count(*) From Board B Where B.ParentID=A.BoardID) As Child From Board A Where A.ParentID=0 Order By A.OrderID, A.BoardID")
        End Function

        ''' <summary>Sub-boards of a category: BoardID, BoardName, ParentID, BoardType, ClassID.</summary>
        Public Function Admin_Board(ByVal ParentID As Integer) As DataTable
            Return DbTable("Select BoardID, BoardName, ParentID, BoardType, ClassID From Board Where ParentID=@ParentID Order By OrderID, BoardID", "@ParentID", ParentID)
        End Function

        ''' <summary>Deletes a board with its topics; returns 1 (and deletes nothing) when it has sub-boards, else 0.</summary>
        Public Function Admin_Board_Del(ByVal BoardID As Integer, ByVal ParentID As Integer) As Integer
            ' A board that has sub-boards is left untouched and 1 is returned, so its children
            ' must be deleted first.
            If N(DbScalar("Select Count(*) From Board Where ParentID=@BoardID", "@BoardID", BoardID)) > 0 Then Return 1
            ' Rows are removed children first. The two vote deletes find their topics through
            ' BBSTopic, so they must run before BBSTopic is cleared; otherwise their subqueries
            ' would match nothing and the votes would remain.
            DbExecute("Delete From BBSVoteUser Where TopicID In (Select ID From BBSTopic Where BoardID=@BoardID)", "@BoardID", BoardID)
            DbExecute("Delete From BBSVote Where TopicID In (Select ID From BBSTopic Where BoardID=@BoardID)", "@BoardID", BoardID)
            DbExecute("Delete From FavList Where BoardID=@BoardID", "@BoardID", BoardID)
            DbExecute("Delete From BBSReply Where BoardID=@BoardID", "@BoardID", BoardID)
            DbExecute("Delete From BBSTopic Where BoardID=@BoardID", "@BoardID", BoardID)
            ' The board row goes last. Each statement runs on its own connection, so a failure
            ' part-way leaves the earlier deletions done.
            DbExecute("Delete From Board Where BoardID=@BoardID", "@BoardID", BoardID)
            Return 0
        End Function

        ''' <summary>Returns 0 when no member of that name exists, else the member's UserID.</summary>
        Public Function Admin_Board_Add(ByVal ManagerName As String) As Integer
            ' The name is trimmed before lookup; no match gives Nothing, which N turns into 0.
            Return N(DbScalar("Select Top 1 UserID From UserData Where UserName=@UserName", "@UserName", Trim(S(ManagerName))))
        End Function

        ''' <summary>Adds a board (ParentID 0 = category). Members named as managers become 版主 (class 3) unless their class is higher.</summary>
        Public Sub Admin_Board_Add(ByVal ParentID As Integer, ByVal BoardName As String, ByVal Introduce As String, ByVal BoardImg As String, ByVal Manager As String)
            ' The new board goes after its siblings at Max(OrderID) + 1. The first child of a
            ' parent gets 1, since Max over no rows is NULL and N maps it to 0.
            Dim orderID As Integer = N(DbScalar("Select Max(OrderID) From Board Where ParentID=@ParentID", "@ParentID", ParentID)) + 1
            ' All spaces are removed, so "a, b" is stored as "a,b" and the names split cleanly
            ' below.
            Dim managers As String = Replace(Trim(S(Manager)), " ", "")
            ' BoardType 0, ClassID 5, an empty BoardUser and the BoardSetting literal are fixed
            ' defaults of every new board.
            DbExecute("Insert Into Board(BoardName,ParentID,BoardType,ClassID,Introduce,BoardImg,Manager,BoardUser,BoardSetting,OrderID) " & _
                      "Values(@BoardName,@ParentID,0,5,@Introduce,@BoardImg,@Manager,'','0,0,100,50000',@OrderID)", _
                "@BoardName", S(BoardName), "@ParentID", ParentID, "@Introduce", S(Introduce), "@BoardImg", S(BoardImg), "@Manager", managers, "@OrderID", orderID)
            If managers <> "" Then
                Dim m() As String = Split(managers, ",")
                Dim i As Integer
                For i = 0 To m.Length - 1
                    ' Empty entries, such as those from "a,,b", are skipped.
                    If m(i) <> "" Then
                        ' Only members whose ClassID is above 3 are set to 3; members at 1 to 3
                        ' keep their class, and an unknown name updates nothing.
                        DbExecute("Update UserData Set ClassID=3 Where UserName=@UserName And ClassID>3", "@UserName", m(i))
                    End If
                Next
            End If
        End Sub

        ''' <summary>User classes for the board permission page: ClassID, ClassName.</summary>
        Public Function Admin_BoardClassSetting() As DataRow()
            Return DbRows("Select ClassID, ClassName From UserClass Order By ClassID")
        End Function

        ''' <summary>Sets the user class of a board.</summary>
        Public Sub Admin_BoardClassSetting(ByVal BoardID As String, ByVal ClassID As String)
            ' If either value fails Model.Text.IsNumeric, nothing is updated; Or evaluates both
            ' tests.
            If Not Model.Text.IsNumeric(BoardID) Or Not Model.Text.IsNumeric(ClassID) Then Exit Sub
            DbExecute("Update Board Set ClassID=@ClassID Where BoardID=@BoardID", "@ClassID", CInt(ClassID), "@BoardID", CInt(BoardID))
        End Sub

#End Region

#Region "User classes"

        ''' <summary>All user classes: ClassID, ClassName, ClassSetting.</summary>
        Public Function Admin_UserClass_Get() As DataTable
            Return DbTable("Select ClassID, ClassName, ClassSetting From UserClass Order By ClassID")
        End Function

        ''' <summary>Members of a class: 0 UserID, 1 UserName.</summary>
        Public Function Admin_UserClass_GetUser(ByVal ClassID As Integer) As DataRow()
            Return DbRows("Select UserID, UserName From UserData Where ClassID=@ClassID", "@ClassID", ClassID)
        End Function

        ''' <summary>Moves a member (of a class about to be deleted) to the new-member class 4, grade 1.</summary>
        Public Sub Admin_UserClass_DelUpdate(ByVal UserName As String, ByVal UserID As Integer)
            ' Only UserID selects the row; ClassID 4 and GradeID 1 are fixed targets.
            DbExecute("Update UserData Set ClassID=4, GradeID=1 Where UserID=@UserID", "@UserID", UserID)
        End Sub

        ''' <summary>One class: ClassID, ClassName, ClassSetting.</summary>
        Public Function Admin_UserClass_GetByClassID(ByVal ClassID As Integer) As DataRow()
            Return DbRows("Select ClassID, ClassName, ClassSetting From UserClass Where ClassID=@ClassID", "@ClassID", ClassID)
        End Function

        ''' <summary>Adds a class and a grade of the same name: 1 = grade name used, 2 = class name used, 0 = added.</summary>
        Public Function Admin_UserClass_Add(ByVal ClassName As String, ByVal ClassSetting As String) As Integer
            Dim name As String = S(ClassName)
            ' Grade names are checked first, so a name already used as both a grade and a class
            ' returns 1.
            If N(DbScalar("Select Count(*) From UserGrade Where GradeName=@Name", "@Name", name)) > 0 Then Return 1
            If N(DbScalar("Select Count(*) From UserClass Where ClassName=@Name", "@Name", name)) > 0 Then Return 2
            DbExecute("Insert Into UserClass(ClassName,ClassSetting) Values(@Name,@Setting)", "@Name", name, "@Setting", S(ClassSetting))
            ' The new ClassID is read back as the highest ClassID carrying the name just inserted.
            Dim newID As Integer = N(DbScalar("Select Max(ClassID) From UserClass Where ClassName=@Name", "@Name", name))
            ' The paired grade gets the next GradeNum over all grades (1 when there are none),
            ' MinPosts 0 and an empty picture, and is tied to the new class.
            Dim gradeNum As Integer = N(DbScalar("Select Max(GradeNum) From UserGrade")) + 1
            DbExecute("Insert Into UserGrade(GradeName,GradeNum,GradePic,MinPosts,ClassID) Values(@Name,@GradeNum,'',0,@ClassID)", _
                "@Name", name, "@GradeNum", gradeNum, "@ClassID", newID)
            Return 0
        End Function

        Public Sub Admin_UserClass_Edit(ByVal ClassID As Integer, ByVal ClassName As String, ByVal ClassSetting As String)
            ' Overwrites the name and setting of one class; unlike Add, no name check is made.
            DbExecute("Update UserClass Set ClassName=@Name, ClassSetting=@Setting Where ClassID=@ClassID", _
                "@Name", S(ClassName), "@Setting", S(ClassSetting), "@ClassID", ClassID)
        End Sub

        ''' <summary>Deletes a class and its non-system grades; members on those grades go back to grade 1.</summary>
        Public Sub Admin_UserClass_Del(ByVal ClassID As Integer)
            ' Order matters: members are moved off the class's grades while those grades still
            ' exist for the subquery, and only then are the grades deleted. GradeIDs 1 to 3 are
            ' kept even when they belong to this class.
            DbExecute("Update UserData Set GradeID=1 Where GradeID In (Select GradeID From UserGrade Where ClassID=@ClassID And GradeID>3)", "@ClassID", ClassID)
            DbExecute("Delete From UserGrade Where ClassID=@ClassID And GradeID>3", "@ClassID", ClassID)
            ' Members of the class move to class 4 before the class row is deleted.
            DbExecute("Update UserData Set ClassID=4 Where ClassID=@ClassID", "@ClassID", ClassID)
            DbExecute("Delete From UserClass Where ClassID=@ClassID", "@ClassID", ClassID)
        End Sub

#End Region

#Region "User grades"

        ''' <summary>All grades: 0 GradeID, 1 GradeName, 2 GradeNum, 3 GradePic, 4 MinPosts, 5 ClassID.</summary>
        Public Function Admin_UserGrade_Get() As DataRow()
            Return DbRows("Select GradeID, GradeName, GradeNum, GradePic, MinPosts, ClassID From UserGrade Order By GradeID")
        End Function

        Public Function Admin_UserGrade_GetUserCount(ByVal GradeID As Integer) As Integer
            Return N(DbScalar("Select Count(*) From UserData Where GradeID=@GradeID", "@GradeID", GradeID))
        End Function

        ''' <summary>Adds a grade; returns the GradeID of an existing grade of that name (nothing added), else 0.</summary>
        Public Function Admin_UserGrade_Add(ByVal GradeName As String, ByVal GradeNum As Integer, ByVal GradePic As String, ByVal MinPosts As Integer, ByVal ClassID As Integer) As Integer
            ' Matching is by name only. A duplicate returns that grade's ID, so a positive result
            ' means a clash and 0 means the grade was added.
            Dim existing As Integer = N(DbScalar("Select Top 1 GradeID From UserGrade Where GradeName=@Name", "@Name", S(GradeName)))
            If existing > 0 Then Return existing
            DbExecute("Insert Into UserGrade(GradeName,GradeNum,GradePic,MinPosts,ClassID) Values(@Name,@GradeNum,@GradePic,@MinPosts,@ClassID)", _
                "@Name", S(GradeName), "@GradeNum", GradeNum, "@GradePic", S(GradePic), "@MinPosts", MinPosts, "@ClassID", ClassID)
            Return 0
        End Function

        ''' <summary>Deletes a grade; its members go back to grade 1.</summary>
        Public Sub Admin_UserGrade_Del(ByVal GradeID As Integer)
            ' Members are reset to grade 1 before the grade row is removed.
            DbExecute("Update UserData Set GradeID=1 Where GradeID=@GradeID", "@GradeID", GradeID)
            DbExecute("Delete From UserGrade Where GradeID=@GradeID", "@GradeID", GradeID)
        End Sub

        Public Sub Admin_UserGrade_Edit(ByVal GradeID As Integer, ByVal GradeName As String, ByVal GradeNum As Integer, ByVal GradePic As String, ByVal MinPosts As Integer, ByVal ClassID As Integer)
            ' Every column is overwritten; GradeName is not checked against other grades here.
            DbExecute("Update UserGrade Set GradeName=@Name, GradeNum=@GradeNum, GradePic=@GradePic, MinPosts=@MinPosts, ClassID=@ClassID Where GradeID=@GradeID", _
                "@Name", S(GradeName), "@GradeNum", GradeNum, "@GradePic", S(GradePic), "@MinPosts", MinPosts, "@ClassID", ClassID, "@GradeID", GradeID)
        End Sub

#End Region

#Region "Member edit"

        ''' <summary>One member with named columns (UserData columns plus GradeName and ClassName); empty when not found.</summary>
        Public Function Admin_UserEdit_ShowUser(ByVal UserID As String) As DataRow()
            ' A non-numeric ID, or one longer than 9 characters, returns an empty array without a
            ' query, which keeps CInt within Integer range.
            If Not Model.Text.IsNumeric(UserID) OrElse Len(UserID) > 9 Then Return New DataRow() {}
            ' Left joins keep the member even when GradeID or ClassID points at no row, and ISNULL
            ' then gives "" for the missing names.
            Return DbRows("Select U.UserID, U.UserName, U.Password, U.Question, U.Answer, U.ClassID, U.GradeID, U.Sex, U.Email, U.HomePage, U.OICQ, U.ICQ, U.MSN, U.City, " & _
                          "U.HeadFile, U.HeadWidth, U.HeadHeight, U.Sign, U.Birthday, U.RegistTime, U.RegistIP, U.LastLoginTime, U.LastLoginIP, " & _
                          "U.LoginTimes, U.TopicNum, U.PostNum, U.DigestNum, U.DeletedNum, U.Moneys, U.Points, U.Charm, U.Remark, U.MessageCount, U.UserStatus, U.user_type, " & _
                          "ISNULL(G.GradeName, '') As GradeName, ISNULL(C.ClassName, '') As ClassName " & _
                          "From UserData U Left Join UserGrade G On G.GradeID=U.GradeID Left Join UserClass C On C.ClassID=U.ClassID Where U.UserID=@UserID", "@UserID", CInt(UserID))
        End Function

        ''' <summary>
        ''' Saves the admin's edit of a member. The password / answer (already MD5) change only when
        ''' their flag is 1; a new UserName is taken only when no other member has it (it is then
        ''' carried to the member's topics, posts, messages, favourites and votes). Nothing is saved
        ''' when the member does not exist.
        ''' </summary>
        Public Sub Admin_UserEdit_Update(ByVal UserID As String, ByVal UserName As String, ByVal NewPassword As String, ByVal NewAnswer As String, _
                ByVal ClassID As String, ByVal Question As String, ByVal Sex As String, ByVal Email As String, ByVal HomePage As String, _
                ByVal OICQ As String, ByVal ICQ As String, ByVal MSN As String, ByVal HeadFile As String, ByVal HeadWidth As String, _
                ByVal HeadHeight As String, ByVal City As String, ByVal Sign As String, ByVal Birthday As String, ByVal RegistTime As String, _
                ByVal LastLoginTime As String, ByVal Remark As String, ByVal Charm As String, ByVal Moneys As String, ByVal TopicNum As String, _
                ByVal PostNum As String, ByVal DigestNum As String, ByVal DeletedNum As String, ByVal UserStatus As String, _
                ByVal IsChangeAnswer As Integer, ByVal IsChangePassword As Integer)
            If Not Model.Text.IsNumeric(UserID) OrElse Len(UserID) > 9 Then Exit Sub
            Dim id As Integer = CInt(UserID)
            ' An empty result, whether from a missing row or a NULL name, stops the save.
            Dim oldName As String = S(DbScalar("Select UserName From UserData Where UserID=@UserID", "@UserID", id))
            If oldName = "" Then Exit Sub

            ' sets and args grow together. Each column adds "[col]=@col" to sets and its
            ' name/value pair to args; args starts with @UserID for the Where clause.
            Dim sets As New List(Of String)
            Dim args As New List(Of Object)
            args.Add("@UserID") : args.Add(id)
            Dim addSet As Action(Of String, Object) = Sub(col As String, v As Object)
                                                          sets.Add("[" & col & "]=@" & col)
                                                          args.Add("@" & col)
                                                          args.Add(v)
                                                      End Sub
            ' Password and answer are written only when their flag is 1 and the value is
            ' non-empty, so a blank field keeps the stored hash.
            If IsChangePassword = 1 AndAlso S(NewPassword) <> "" Then addSet("Password", S(NewPassword))
            If IsChangeAnswer = 1 AndAlso S(NewAnswer) <> "" Then addSet("Answer", S(NewAnswer))
            ' A class that is not numeric, or has 10 or more characters, is left unchanged.
            If Model.Text.IsNumeric(ClassID) AndAlso Len(ClassID) < 10 Then addSet("ClassID", CInt(ClassID))
            addSet("Question", S(Question))
            addSet("Sex", S(Sex))
            addSet("Email", S(Email))
            addSet("HomePage", S(HomePage))
            addSet("OICQ", S(OICQ))
            addSet("ICQ", S(ICQ))
            addSet("MSN", S(MSN))
            addSet("HeadFile", S(HeadFile))
            ' Numeric fields pass through N, so a blank or non-numeric box stores 0 rather than
            ' keeping the old value, while "12px" stores 12.
            addSet("HeadWidth", N(HeadWidth))
            addSet("HeadHeight", N(HeadHeight))
            addSet("City", S(City))
            addSet("Sign", S(Sign))
            addSet("Birthday", S(Birthday))
            ' The two times are written only when they parse as dates; otherwise the stored values
            ' stay.
            If IsDate(S(RegistTime)) Then addSet("RegistTime", CDate(RegistTime))
            If IsDate(S(LastLoginTime)) Then addSet("LastLoginTime", CDate(LastLoginTime))
            addSet("Remark", S(Remark))
            addSet("Charm", N(Charm))
            addSet("Moneys", N(Moneys))
            addSet("TopicNum", N(TopicNum))
            addSet("PostNum", N(PostNum))
            addSet("DigestNum", N(DigestNum))
            addSet("DeletedNum", N(DeletedNum))
            ' A blank status keeps the current one; any other text is stored through N.
            If S(UserStatus) <> "" Then addSet("UserStatus", N(UserStatus))

            Dim newName As String = Trim(S(UserName))
            Dim rename As Boolean = False
            ' The new name is taken only when it differs from the old one and no other member has
            ' it. Otherwise the old name stays and nothing is renamed elsewhere.
            If newName <> "" AndAlso newName <> oldName AndAlso _
                    N(DbScalar("Select Count(*) From UserData Where UserName=@UserName And UserID<>@UserID", "@UserName", newName, "@UserID", id)) = 0 Then
                addSet("UserName", newName)
                rename = True
            End If

            ' sets always holds the unconditional columns, so the Set list is never empty.
            DbExecute("Update UserData Set " & String.Join(",", sets.ToArray()) & " Where UserID=@UserID", args.ToArray())

            ' The other tables store the name, not the ID, so they are matched on the old name
            ' after UserData is saved; each statement runs on its own connection.
            If rename Then
                DbExecute("Update BBSTopic Set UserName=@New Where UserName=@Old", "@New", newName, "@Old", oldName)
                DbExecute("Update BBSTopic Set LastReplyUser=@New Where LastReplyUser=@Old", "@New", newName, "@Old", oldName)
                DbExecute("Update BBSReply Set UserName=@New Where UserName=@Old", "@New", newName, "@Old", oldName)
                DbExecute("Update UserMessage Set SendFrom=@New Where SendFrom=@Old", "@New", newName, "@Old", oldName)
                DbExecute("Update UserMessage Set SendTo=@New Where SendTo=@Old", "@New", newName, "@Old", oldName)
                DbExecute("Update FavList Set UserName=@New Where UserName=@Old", "@New", newName, "@Old", oldName)
                DbExecute("Update BBSVoteUser Set UserName=@New Where UserName=@Old", "@New", newName, "@Old", oldName)
                ' The member's online-list row is removed instead of renamed.
                DbExecute("Delete From SysOnlineUser Where UserName=@Old", "@Old", oldName)
            End If
        End Sub

#End Region

#Region "Links"

        ''' <summary>All links: 0 ID, 1 LinkName, 2 LinkURL, 3 Logo, 4 Introduce.</summary>
        Public Function Admin_Link() As DataRow()
            Return DbRows("Select ID, LinkName, LinkURL, Logo, Introduce From Link Order By ID")
        End Function

        ''' <summary>Deletes every link (the batch edit inserts them again).</summary>
        Public Sub Admin_Link_Del()
            DbExecute("Delete From Link")
        End Sub

        Public Sub Admin_Link_Del(ByVal ID As Integer)
            DbExecute("Delete From Link Where ID=@ID", "@ID", ID)
        End Sub

        ''' <summary>Inserts a link with a given serial number (batch edit).</summary>
        Public Sub Admin_Link_Insert(ByVal ID As Integer, ByVal LinkName As String, ByVal LinkURL As String, ByVal Logo As String, ByVal Introduce As String)
            ' The caller supplies ID, so this insert makes no check of its own for duplicate IDs.
            DbExecute("Insert Into Link(ID,LinkName,LinkURL,Logo,Introduce) Values(@ID,@LinkName,@LinkURL,@Logo,@Introduce)", _
                "@ID", ID, "@LinkName", S(LinkName), "@LinkURL", S(LinkURL), "@Logo", S(Logo), "@Introduce", S(Introduce))
        End Sub

        ''' <summary>Adds a link with the next serial number.</summary>
        Public Sub Admin_Link_Add(ByVal LinkName As String, ByVal LinkURL As String, ByVal Logo As String, ByVal Introduce As String)
            ' The next serial is Max(ID) + 1, or 1 when the table is empty, because Max then gives
            ' NULL and N gives 0.
            Dim id As Integer = N(DbScalar("Select Max(ID) From Link")) + 1
            Admin_Link_Insert(id, LinkName, LinkURL, Logo, Introduce)
        End Sub

#End Region

    End Class
End Namespace
