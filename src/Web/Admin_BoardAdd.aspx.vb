Imports System.Web.UI.WebControls

Namespace Web
Public Class Admin_BoardAdd
    Inherits System.Web.UI.Page
    Protected WithEvents Requiredfieldvalidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Requiredfieldvalidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    ''' <summary>
    ''' The first entry, with value 0, makes the new board a category. The entries after it are the
    ''' existing top-level boards.
    ''' </summary>
    Protected WithEvents ParentID As System.Web.UI.WebControls.DropDownList
    Protected WithEvents BoardName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Introduce As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents Manager As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents BoardImg As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Button1 As System.Web.UI.HtmlControls.HtmlInputButton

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
        Dim CurParentID As Integer = 0
        Dim ReqParentID As String = Request("ParentID")

        ' A missing or non-numeric ParentID leaves CurParentID at 0, so no board entry is
        ' preselected.
        If Model.Text.IsNumeric(ReqParentID) = True Then
            CurParentID = CType(ReqParentID, Integer)
        End If

        BBS.Head(5)

        If IsPostBack = False Then
            ' Column 0 of each row is the board ID and column 1 is its name.
            Dim Rowv As DataRow() = BBS.Admin_Board().Select()
            Dim i As Integer

            ParentID.Items.Add(New ListItem("做为论坛分类", 0))
            For i = 0 To Rowv.Length - 1
                ParentID.Items.Add(New ListItem(Rowv(i)(1), Rowv(i)(0)))
                ' The offset of one skips the category entry at index 0, so a match on row 2
                ' selects Items(3).
                If CurParentID = Rowv(i)(0) Then ParentID.Items(i + 1).Selected = True
            Next
        End If

    End Sub

    '添加论坛
    Private Sub Button1_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.ServerClick
        If Not IsValid Then Exit Sub
        ' The selected value goes through Long and then narrows to Integer.
        Dim PID As Integer = CType(ParentID.SelectedValue, Long)
        Dim ManagerStr As String = Manager.Value, i As Integer
        '判断版主是否为空
        If ManagerStr <> "" Then
            '遍历用户名是否存在于论坛数据库
            Dim MR As String() = Split(ManagerStr, ",")
            For i = 0 To MR.Length - 1
                If BBS.Admin_Board_Add(MR(i)) = 0 Then
                    BBS.ErrMsg = "<li>您所写的版主名，还未注册或已被删除。"
                    BBS.BBS_Error()
                End If
            Next
        End If
        BBS.Admin_Board_Add(PID, BoardName.Value, Introduce.Value, BoardImg.Value, Manager.Value)
        Dim RowV As DataRow() = BBS.Admin_Board().Select()
        ' Clears the cached sub-board list of every top-level board, which includes the parent of
        ' the new board.
        For i = 0 To RowV.Length - 1 '删除父论坛
            BBS.Cache.DelCache("SmallBoard_" & RowV(i)(0))
        Next

        BBS.InsertLog("添加了新的论坛,其名论坛称为:" & BoardName.Value)

        BBS.SuccMsg = "论坛添加成功！<br>该论坛目前权限设置为默认选项，建议您返回论坛管理中心重新设置该论坛的权限设置。"
        BBS.BBS_Success()
    End Sub
End Class
End Namespace
