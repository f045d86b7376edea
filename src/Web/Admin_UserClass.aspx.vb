' Runs the admin page for forum user groups: it lists the groups, fills a form to edit one, adds
' or saves a group, and deletes groups. Page_Load chooses the path from the Action query value: no
' Action on a first request binds the list, "Edit" switches the form to edit mode, and "Del"
' deletes. All per-group permissions are stored as one comma-separated string of 21 fields in a
' fixed order. MakeEdit reads fields by position and both click handlers build the string in the
' same order, so any change must keep all three in step.
Option Strict Off
Option Explicit On 
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI.WebControls
Imports ObvoTor.Forum.Components
Namespace Web
Public Class Admin_UserClass
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared helper that every handler here goes through for data access, logging and the error or
    ''' success messages.
    ''' </summary>
    Public BBS As New Forum.Components.Admin_Publics()

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents UserClassInfo As System.Web.UI.WebControls.Repeater
    Protected WithEvents ActionStr As System.Web.UI.WebControls.Label
    Protected WithEvents Requiredfieldvalidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CanViewUserInfo As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanViewNewTopic As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanViewTopicDigest As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanNewTopic As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanPostMyTopic As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanPostOrtherTopic As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanNewTopicVote As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanPostTopicVote As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanEditMyTopic As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanSendMessage As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanDelTopic As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanMoveTopic As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanTopTopic As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanAllTopTopic As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanEditTopic As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanDigestTopic As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents CanLockTopic As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents ClassName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents ClassID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents SendMaxCount As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents SendMessageMaxSize As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents MessageMaxSize As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents AddUserClass As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents EditUserClass As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents SavePost As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents CanUpfile As System.Web.UI.WebControls.RadioButtonList

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object
#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动下面这行！
        InitializeComponent()
    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Add mode is the default on every request; the Edit branch below switches it to edit
        ' mode.
        ActionStr.Text = "添加用户组"
        EditUserClass.Visible = False

        ' Called on every request, before any Action is dispatched.
        BBS.Head(9)
        ' The list is bound only on a first request with no Action, so edit, delete and button
        ' postbacks do not reload it here.
        If Not Me.IsPostBack And Request("Action") = "" Then
            UserClassInfo.DataSource = BBS.Admin_UserClass_Get.DefaultView
            UserClassInfo.DataBind()
        End If

        '//查看用户组信息
        If Request("Action") = "Edit" Then
            ActionStr.Text = "修改用户组"
            AddUserClass.Visible = False
            EditUserClass.Visible = True
            ' The stored settings are loaded into the form only when the hidden SavePost field
            ' holds 1, which is compared as a number because Option Strict is Off.
            If SavePost.Value = 1 Then
                MakeEdit()
            End If
            ' Writing 0 back means the next postback, the Save click, skips MakeEdit. Page_Load
            ' runs before the click handler, so reloading here would replace the administrator's
            ' choices with the stored values before EditUserClass_ServerClick reads them.
            SavePost.Value = 0
        End If
        '//删除用户组
        If Request("Action") = "Del" Then
            DelUserClass()
        End If
    End Sub
    Private Sub UserClassInfo_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles UserClassInfo.ItemCreated
        ' Only data rows are filled; header, footer and separator templates have no group row.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim userclass As DataRowView = CType(e.Item.DataItem, DataRowView)
            ' When items are rebuilt from view state on a postback, DataItem is Nothing, so the
            ' labels and links keep their saved state and are not filled again.
            If Not userclass Is Nothing Then
                Dim hlClassName As Label
                hlClassName = CType(e.Item.FindControl("ClassNames"), Label)
                hlClassName.Text = userclass("ClassName")
                Dim hlCount As Label
                hlCount = CType(e.Item.FindControl("ClassUserCount"), Label)
                ' The member count is the number of rows from Admin_UserClass_GetUser, so that
                ' call is made once for each listed group.
                hlCount.Text = BBS.Admin_UserClass_GetUser(userclass("ClassID")).Length()
                Dim hlEditLink As HyperLink
                hlEditLink = CType(e.Item.FindControl("EditLink"), HyperLink)
                hlEditLink.NavigateUrl = "Admin_UserClass.aspx?Action=Edit&ClassID=" & userclass("ClassID")
                Dim UserList As HyperLink
                UserList = CType(e.Item.FindControl("UserList"), HyperLink)
                UserList.NavigateUrl = "Admin_Users.aspx?Action=ClassID&ClassID=" & userclass("ClassID")
                ' Only groups above 5 get a delete URL, which matches the check in DelUserClass.
                ' For example, ClassID 5 shows no working delete link and ClassID 6 links to
                ' Action=Del&ClassID=6.
                If userclass("ClassID") > 5 Then
                    Dim hlDelLink As HyperLink
                    hlDelLink = CType(e.Item.FindControl("DelLink"), HyperLink)
                    hlDelLink.NavigateUrl = "Admin_UserClass.aspx?Action=Del&ClassID=" & userclass("ClassID")
                End If
            End If
        End If
    End Sub
    Private Sub MakeEdit()
        ' The id comes from the query string; CInt throws on text that is not numeric.
        Dim ClassID As Integer = CInt(Request("ClassID"))
        Dim UserClassRows As DataRow() = BBS.Admin_UserClass_GetByClassID(ClassID)
        ' An unknown id is reported through ErrMsg and BBS_Error. The lines below read row 0.
        If UserClassRows.Length = 0 Then
            BBS.ErrMsg = "没有此用户组。"
            BBS.BBS_Error()
        End If
        Me.ClassID.Value = ClassID
        Me.ClassName.Value = UserClassRows(0)("ClassName")
        '用户组设置，以逗号分割
        Dim ClassSetting() As String = Split(UserClassRows(0)("ClassSetting"), ",")
        If ClassSetting(0) = "1" Then
            Me.CanViewUserInfo.Items(0).Selected = True
        Else
            Me.CanViewUserInfo.Items(1).Selected = True
        End If
        If ClassSetting(1) = "1" Then
            Me.CanViewNewTopic.Items(0).Selected = True
        Else
            Me.CanViewNewTopic.Items(1).Selected = True
        End If
        If ClassSetting(2) = "1" Then
            Me.CanViewTopicDigest.Items(0).Selected = True
        Else
            Me.CanViewTopicDigest.Items(1).Selected = True
        End If
        If ClassSetting(3) = "1" Then
            Me.CanNewTopic.Items(0).Selected = True
        Else
            Me.CanNewTopic.Items(1).Selected = True
        End If
        If ClassSetting(4) = "1" Then
            Me.CanPostMyTopic.Items(0).Selected = True
        Else
            Me.CanPostMyTopic.Items(1).Selected = True
        End If
        If ClassSetting(5) = "1" Then
            Me.CanPostOrtherTopic.Items(0).Selected = True
        Else
            Me.CanPostOrtherTopic.Items(1).Selected = True
        End If
        If ClassSetting(6) = "1" Then
            ' Index 6 is CanUpfile, which is out of declaration order but matches its place in the
            ' string built by both click handlers.
            Me.CanUpfile.Items(0).Selected = True
        Else
            Me.CanUpfile.Items(1).Selected = True
        End If
        If ClassSetting(7) = "1" Then
            Me.CanNewTopicVote.Items(0).Selected = True
        Else
            Me.CanNewTopicVote.Items(1).Selected = True
        End If
        If ClassSetting(8) = "1" Then
            Me.CanPostTopicVote.Items(0).Selected = True
        Else
            Me.CanPostTopicVote.Items(1).Selected = True
        End If
        If ClassSetting(9) = "1" Then
            Me.CanEditMyTopic.Items(0).Selected = True
        Else
            Me.CanEditMyTopic.Items(1).Selected = True
        End If
        If ClassSetting(10) = "1" Then
            Me.CanSendMessage.Items(0).Selected = True
        Else
            Me.CanSendMessage.Items(1).Selected = True
        End If
        ' Fields 11 to 13 are free text and are copied into the inputs exactly as stored.
        Me.SendMaxCount.Value = ClassSetting(11)
        Me.SendMessageMaxSize.Value = ClassSetting(12)
        Me.MessageMaxSize.Value = ClassSetting(13)
        ' Fields 14 to 20 hold the topic-management permissions, in the same order as in the built
        ' string.
        If ClassSetting(14) = "1" Then
            Me.CanDelTopic.Items(0).Selected = True
        Else
            Me.CanDelTopic.Items(1).Selected = True
        End If
        If ClassSetting(15) = "1" Then
            Me.CanMoveTopic.Items(0).Selected = True
        Else
            Me.CanMoveTopic.Items(1).Selected = True
        End If
        If ClassSetting(16) = "1" Then
            Me.CanTopTopic.Items(0).Selected = True
        Else
            Me.CanTopTopic.Items(1).Selected = True
        End If
        If ClassSetting(17) = "1" Then
            Me.CanAllTopTopic.Items(0).Selected = True
        Else
            Me.CanAllTopTopic.Items(1).Selected = True
        End If
        If ClassSetting(18) = "1" Then
            Me.CanEditTopic.Items(0).Selected = True
        Else
            Me.CanEditTopic.Items(1).Selected = True
        End If
        If ClassSetting(19) = "1" Then
            Me.CanDigestTopic.Items(0).Selected = True
        Else
            Me.CanDigestTopic.Items(1).Selected = True
        End If
        If ClassSetting(20) = "1" Then
            Me.CanLockTopic.Items(0).Selected = True
        Else
            Me.CanLockTopic.Items(1).Selected = True
        End If
    End Sub
    Private Sub AddUserClass_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddUserClass.ServerClick
        ' Stops when any page validator fails, for example Requiredfieldvalidator1.
        If Not IsValid Then Exit Sub
        ' Builds the 21 fields in the order MakeEdit reads them: eleven radio values, then the
        ' three text inputs, then seven radio values. The text inputs are joined unescaped, so a
        ' comma typed into one would shift every later field by one position.
        Dim ClassSetting As String = Me.CanViewUserInfo.SelectedValue & "," & _
        Me.CanViewNewTopic.SelectedValue & "," & _
        Me.CanViewTopicDigest.SelectedValue & "," & _
        Me.CanNewTopic.SelectedValue & "," & _
        Me.CanPostMyTopic.SelectedValue & "," & _
        Me.CanPostOrtherTopic.SelectedValue & "," & _
        Me.CanUpfile.SelectedValue & "," & _
        Me.CanNewTopicVote.SelectedValue & "," & _
        Me.CanPostTopicVote.SelectedValue & "," & _
        Me.CanEditMyTopic.SelectedValue & "," & _
        Me.CanSendMessage.SelectedValue & "," & _
        SendMaxCount.Value & "," & _
        SendMessageMaxSize.Value & "," & _
        MessageMaxSize.Value & "," & _
        Me.CanDelTopic.SelectedValue & "," & _
        Me.CanMoveTopic.SelectedValue & "," & _
        Me.CanTopTopic.SelectedValue & "," & _
        Me.CanAllTopTopic.SelectedValue & "," & _
        Me.CanEditTopic.SelectedValue & "," & _
        Me.CanDigestTopic.SelectedValue & "," & _
        Me.CanLockTopic.SelectedValue
        ' Return code 1 reports that the level name already exists, and code 2 reports that the
        ' group name already exists. Any other code goes on to logging and the success message.
        Select Case BBS.Admin_UserClass_Add(Me.ClassName.Value, ClassSetting)
            Case 1
                BBS.ErrMsg = "等级名称为：" & Me.ClassName.Value & " 已经存在！"
                BBS.BBS_Error()
            Case 2
                BBS.ErrMsg = "用户组称为：" & Me.ClassName.Value & " 已经存在！"
                BBS.BBS_Error()
        End Select
        ' The success text says a forum level was added for the new group at the same time.
        BBS.InsertLog("用户组添加成功")
        BBS.SuccMsg = "用户组添加成功，其中同时对该组新增了论坛等级。"
        BBS.BBS_Success()
    End Sub
    Private Sub EditUserClass_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditUserClass.ServerClick
        If Not IsValid Then Exit Sub
        ' The id comes from the hidden field that MakeEdit filled, not from the query string.
        Dim ClassID As String = Me.ClassID.Value
        Dim ClassSetting As String = Me.CanViewUserInfo.SelectedValue & "," & _
        Me.CanViewNewTopic.SelectedValue & "," & _
        Me.CanViewTopicDigest.SelectedValue & "," & _
        Me.CanNewTopic.SelectedValue & "," & _
        Me.CanPostMyTopic.SelectedValue & "," & _
        Me.CanPostOrtherTopic.SelectedValue & "," & _
        Me.CanUpfile.SelectedValue & "," & _
        Me.CanNewTopicVote.SelectedValue & "," & _
        Me.CanPostTopicVote.SelectedValue & "," & _
        Me.CanEditMyTopic.SelectedValue & "," & _
        Me.CanSendMessage.SelectedValue & "," & _
        SendMaxCount.Value & "," & _
        SendMessageMaxSize.Value & "," & _
        MessageMaxSize.Value & "," & _
        Me.CanDelTopic.SelectedValue & "," & _
        Me.CanMoveTopic.SelectedValue & "," & _
        Me.CanTopTopic.SelectedValue & "," & _
        Me.CanAllTopTopic.SelectedValue & "," & _
        Me.CanEditTopic.SelectedValue & "," & _
        Me.CanDigestTopic.SelectedValue & "," & _
        Me.CanLockTopic.SelectedValue

        ' Saves the name and the rebuilt setting string together for that id.
        BBS.Admin_UserClass_Edit(CInt(ClassID), Me.ClassName.Value, ClassSetting)
        BBS.InsertLog("用户组修改成功。")
        BBS.SuccMsg = "用户组修改成功。"
        BBS.BBS_Success()
    End Sub
    Private Sub DelUserClass()
        Dim ClassID As String = Request("ClassID")
        ' Ids 1 to 5 are protected groups. For example, ClassID 3 produces the error message,
        ' while ClassID 7 goes on to delete.
        If CInt(ClassID) < 6 Then
            BBS.ErrMsg = "系统默认的用户组不允许删除。"
            BBS.BBS_Error()
        End If
        Dim i As Integer
        ' Each member row is passed to Admin_UserClass_DelUpdate with its column 1 and column 0,
        ' one call per member, before the group itself is removed.
        Dim ClassUsers As DataRow() = BBS.Admin_UserClass_GetUser(CInt(ClassID))
        For i = 0 To ClassUsers.Length - 1
            BBS.Admin_UserClass_DelUpdate(ClassUsers(i)(1), ClassUsers(i)(0))
        Next
        ' Runs after every member has been updated. A group with no members skips the loop and is
        ' deleted directly.
        BBS.Admin_UserClass_Del(CInt(ClassID))
        BBS.InsertLog("用户组删除成功。")
        BBS.SuccMsg = "用户组删除成功。"
        BBS.BBS_Success()
    End Sub
End Class
End Namespace
