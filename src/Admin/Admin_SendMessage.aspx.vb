Option Explicit On
Option Strict On
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ObvoTor.Forum.Components
Imports ObvoTor.Forum.Data
Imports ObvoTor.Forum.Model

Namespace Admin


''' <summary>
''' Lets an administrator send one message to a whole group of users and bulk-delete stored user
''' messages by sender or recipient, by age and read state, or by a keyword in the title or body.
''' The first request fills the group list from UserClass; on each later postback the clicked
''' button's handler builds SQL text, runs it through the shared db object, records the affected
''' count with BBS.InsertLog and reports it through BBS.SuccMsg and BBS_Success. After a send, and
''' after deleting a recipient's messages, UpdateMessageCount recomputes the stored unread count so
''' UserData.MessageCount matches UserMessage.
''' </summary>
Public Class Admin_SendMessage
    Inherits System.Web.UI.Page
#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Submit1 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents Submit2 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents Submit3 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents Submit4 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents DelDate As System.Web.UI.WebControls.DropDownList
    Protected WithEvents KeyWord As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents SelType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Title As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents SType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Message As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents UserName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents SendType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents IsRead As System.Web.UI.WebControls.CheckBox

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Public BBS As New Admin_Publics
    Dim db As New SqlDatabase
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        BBS.Head(CStr(12))
        If Not IsPostBack Then
            Dim i As Integer
            ' Only classes above 5 are added here, with ClassID as the item value, so they reach
            ' the Case Else branch of Submit4_ServerClick rather than the fixed codes 0 to 4.
            Dim DataRow As DataRow() = db.GetDataRow("Select ClassID,ClassName From UserClass Where ClassID>5")
            For i = 0 To DataRow.Length - 1
                SType.Items.Add(New ListItem(CType(DataRow(i).Item(1), String), CType(DataRow(i).Item(0), String)))
            Next
        End If
    End Sub

    Private Sub Submit4_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit4.ServerClick
        Dim SqlStr As String
        ' Codes 0 to 4 are fixed: 0 means online users outside class 5, 1 to 3 mean that ClassID,
        ' and 4 means every user. Any other value is read as a class id, so "7" gives "Where
        ' ClassID=7". Val turns non-numeric text into 0.
        Select Case SType.SelectedValue
            Case "0"
                SqlStr = "Select UserName From SysOnlineUser Where ClassID<>5"
            Case "1"
                SqlStr = "Select UserName From UserData Where ClassID=1"
            Case "2"
                SqlStr = "Select UserName From UserData Where ClassID=2"
            Case "3"
                SqlStr = "Select UserName From UserData Where ClassID=3"
            Case "4"
                SqlStr = "Select UserName From UserData"
            Case Else
                SqlStr = "Select UserName From UserData Where ClassID=" & CStr(CInt(Val(SType.SelectedValue)))
        End Select
        Dim rowdata As DataRow() = db.GetDataRow(SqlStr)
        Dim totalrec As Integer = rowdata.Length
        Dim i As Integer
        Dim us As String
        ' Each recipient gets its own insert with ReadYN=0, followed by a recount. The total
        ' reported is the number of rows selected, not the number of inserts.
        For i = 0 To rowdata.Length - 1
            us = Text.CheckStr(CType(rowdata(i).Item(0), String))
            db.ExecuteUpdate("Insert Into UserMessage(SendFrom,SendTo,Title,Content,SendTime,MessageSize,ReadYN,isDeleted,IP,MISDELETED) values('系统管理员','" & us & "','" & Text.CheckStr(Title.Value) & "','" & Text.CheckStr(Message.Value) & "','" & CType(BBS.BBSNowTime, String) & "'," & Text.Length(Message.Value) & ",0,0,'255.255.255.255',0)")
            UpdateMessageCount(us)
        Next
        BBS.InsertLog("信息发送成功。本次共发送给 " & totalrec & " 个用户")
        BBS.SuccMsg = "信息发送成功。本次共发送给&nbsp;" & totalrec & "&nbsp;个用户"
        BBS.BBS_Success()
    End Sub
    ''' <summary>
    ''' Counts the messages addressed to UserName that still have ReadYN=0 and writes that number to
    ''' the user's MessageCount. The name is placed into both statements as given, so callers pass
    ''' it in the same form they used in their own SQL.
    ''' </summary>
    Private Sub UpdateMessageCount(ByVal UserName As String)
        Dim NewCount As Integer = CType(db.ExecuteScalar("Select Count(*) From UserMessage Where ReadYN=0 And SendTo='" & UserName & "'"), Integer)
        db.ExecuteUpdate("Update UserData Set MessageCount=" & NewCount & " Where UserName='" & UserName & "'")
    End Sub
    Private Sub Submit1_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit1.ServerClick
        If UserName.Value = "" Then
            BBS.ErrMsg = "请输入要批量删除的用户名。"
            BBS.BBS_Error()
        End If
        Dim rowsAffected As Integer
        Dim SqlStr, L_SendTypeStr As String
        ' SendType 0 deletes what the user sent. Any other value deletes what the user received.
        If CDbl(SendType.SelectedValue) = 0 Then
            SqlStr = "Delete From UserMessage Where SendFrom='" & Replace(UserName.Value, "'", "''") & "'"
            L_SendTypeStr = "发送"
        Else
            SqlStr = "Delete From UserMessage Where SendTo='" & Replace(UserName.Value, "'", "''") & "'"
            L_SendTypeStr = "所有"
        End If
        rowsAffected = db.ExecuteUpdate(SqlStr)
        ' Only deleting received messages changes this user's unread count, so the sent-side
        ' branch skips the recount.
        If CDbl(SendType.SelectedValue) = 1 Then UpdateMessageCount(Replace(UserName.Value, "'", "''"))
        BBS.InsertLog("成功删除" & UserName.Value & L_SendTypeStr & "的短信共" & rowsAffected & "条")
        BBS.SuccMsg = "成功删除" & UserName.Value & L_SendTypeStr & "的短信共" & rowsAffected & "条，请继续别的操作。"
        BBS.BBS_Success()
    End Sub

    Private Sub Submit2_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit2.ServerClick
        Dim SqlStr, ReadStr As String
        ' When IsRead is unchecked, only read messages (ReadYN=1) are deleted. When it is checked,
        ' ReadStr stays Nothing, which concatenates as an empty string, so unread messages are
        ' deleted too.
        If IsRead.Checked = False Then
            ReadStr = " AND ReadYN = 1"
        End If
        Select Case DelDate.SelectedValue
            Case "all"
                SqlStr = "Delete FROM UserMessage WHERE Id > 0 " & ReadStr
            Case "7"
                ' DATEDIFF counts whole day boundaries, so with "7" a message sent 8 days ago (8 >
                ' 7) is deleted and one sent exactly 7 days ago is kept.
                SqlStr = "Delete FROM UserMessage WHERE DATEDIFF(D, Sendtime, getdate()) > 7" & ReadStr
            Case "30"
                SqlStr = "Delete FROM UserMessage WHERE DATEDIFF(D, Sendtime, getdate()) > 30" & ReadStr
            Case "60"
                SqlStr = "Delete FROM UserMessage WHERE DATEDIFF(D, Sendtime, getdate()) > 60" & ReadStr
            Case "180"
                SqlStr = "Delete FROM UserMessage WHERE DATEDIFF(D, Sendtime, getdate()) > 180" & ReadStr
        End Select
        Dim rowsAffected As Integer = db.ExecuteUpdate(SqlStr)
        BBS.InsertLog("操作删除" & rowsAffected & "条论坛短信成功")
        BBS.SuccMsg = "操作删除" & rowsAffected & "条论坛短信成功！请继续别的操作。"
        BBS.BBS_Success()
    End Sub

    Private Sub Submit3_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit3.ServerClick
        If KeyWord.Value = "" Then
            BBS.ErrMsg = "请输入关键字"
            BBS.BBS_Error()
        End If
        Dim SqlStr As String
        ' SelType "1" matches the title; every other value matches the body. Quotes are doubled,
        ' but a % or _ in the keyword still acts as a LIKE wildcard.
        If SelType.SelectedValue = "1" Then
            SqlStr = "delete from UserMessage where Title like '%" & Replace(KeyWord.Value, "'", "''") & "%'"
        Else
            SqlStr = "delete from UserMessage where Content like '%" & Replace(KeyWord.Value, "'", "''") & "%'"
        End If
        Dim rowsAffected As Integer = db.ExecuteUpdate(SqlStr)
        BBS.InsertLog("操作删除" & rowsAffected & "条论坛短信成功")
        BBS.SuccMsg = "操作删除" & rowsAffected & "条论坛短信成功！请继续别的操作。"
        BBS.BBS_Success()
    End Sub
End Class
End Namespace
