Imports System.Web.UI.WebControls

Namespace Web
Public Class Admin_Board
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Outer repeater that lists the top-level boards; each of its items holds an inner repeater
    ''' named "SmRep" for that board's sub-boards.
    ''' </summary>
    Protected WithEvents BigRep As System.Web.UI.WebControls.Repeater

    ''' <summary>
    ''' Shared helper for this request, used for the page header, data access, cache clearing,
    ''' logging and the success or error messages.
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
        BBS.Head(5)

        ' The delete runs before the repeater is bound, so any listing built afterwards is read
        ' after the board has been removed.
        If Request("Action") = "Del" Then Del() ' 首先检测删除事件

        '加载
        BigRep.DataSource = BBS.Admin_Board()
        ' Binding raises ItemCreated and then ItemDataBound for each item, and the nested
        ' repeaters are filled during ItemDataBound.
        BigRep.DataBind()

    End Sub
    ''' <summary>
    ''' Fills the labels and links of one top-level board row from its data row.
    ''' </summary>
    Private Sub BigRep_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles BigRep.ItemCreated
        ' Header, footer and separator items are skipped because they carry no board data.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim Rowv As DataRowView = CType(e.Item.DataItem, DataRowView)
            ' DataItem is Nothing when items are rebuilt from view state instead of bound, so the
            ' row is only filled during a real DataBind.
            If Not Rowv Is Nothing Then
                '基本
                Dim ClassName As Label = CType(e.Item.FindControl("BoardName"), Label)
                ClassName.Text = Rowv("BoardName")
                Dim ClassCount As Label = CType(e.Item.FindControl("SmBoardCount"), Label)
                ClassCount.Text = Rowv("Child")
                Dim AddClass As HyperLink = CType(e.Item.FindControl("AddBoard"), HyperLink)
                ' The new board's parent is this board, passed as ParentID to the add page.
                AddClass.NavigateUrl = "Admin_BoardAdd.aspx?ParentID=" & Rowv("BoardID")
                Dim EditClass As HyperLink = CType(e.Item.FindControl("EditBoard"), HyperLink)

                EditClass.NavigateUrl = "Admin_BoardEdit.aspx?BoardID=" & Rowv("BoardID")
                Dim DelClass As HyperLink = CType(e.Item.FindControl("DelBoard"), HyperLink)

                ' Top-level boards are deleted with ParentID=0, which Del later uses to build the
                ' cache key it clears.
                DelClass.NavigateUrl = "Admin_Board.aspx?Action=Del&BoardID=" & Rowv("BoardID") & "&ParentID=0"

                ' With a Child count of 3, clicking shows an alert and returns false so the
                ' browser does not follow the link; with 0 it asks for confirmation first.
                If Rowv("Child") > 0 Then
                    DelClass.Attributes.Add("onclick", "javascript:alert('该论坛含有下属论坛，必须先删除其下属论坛方能删除本论坛！');return false;")
                Else
                    DelClass.Attributes.Add("onclick", "javascript:return confirm('确定删除吗?');")
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Issues one Admin_Board(BoardID) call for each top-level board to bind the inner repeater
    ''' with that board's sub-boards.
    ''' </summary>
    Private Sub BigRep_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles BigRep.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim Rowv As DataRowView = CType(e.Item.DataItem, DataRowView)
            If Not Rowv Is Nothing Then
                Dim InRep As Repeater = e.Item.FindControl("SmRep")
                InRep.DataSource = BBS.Admin_Board(CInt(Rowv("BoardID")))
                InRep.DataBind()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it only runs if the inner repeater's markup wires it as the
    ''' ItemCreated handler; header and footer items fall through the Nothing check.
    ''' </summary>
    Sub SmRep_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs)
        Dim Rowv As DataRowView = CType(e.Item.DataItem, DataRowView)
        If Not Rowv Is Nothing Then
            '基本
            Dim ClassName As Label = CType(e.Item.FindControl("SBoardName"), Label)
            ClassName.Text = Rowv("BoardName")

            Dim SBoardSetting As HyperLink = CType(e.Item.FindControl("SBoardSetting"), HyperLink)
            SBoardSetting.NavigateUrl = "Admin_BoardSetting.aspx?BoardID=" & Rowv("BoardID")

            Dim EditClass As HyperLink = CType(e.Item.FindControl("SEditBoard"), HyperLink)

            EditClass.NavigateUrl = "Admin_BoardEdit.aspx?BoardID=" & Rowv("BoardID")
            Dim DelClass As HyperLink = CType(e.Item.FindControl("SDelBoard"), HyperLink)

            ' Sub-boards carry their own ParentID, so Del clears the cache entry of the board that
            ' contains them.
            DelClass.NavigateUrl = "Admin_Board.aspx?Action=Del&BoardID=" & Rowv("BoardID") & "&ParentID=" & Rowv("ParentID")

            ' Only boards of type 1 show the add-user link and the FG label; for other types these
            ' controls keep the visibility set in the markup.
            If Rowv("BoardType") = 1 Then
                Dim SAddBoardUser As HyperLink = CType(e.Item.FindControl("SAddBoardUser"), HyperLink)
                SAddBoardUser.NavigateUrl = "Admin_AddBoardUser.aspx?BoardID=" & Rowv("BoardID")
                SAddBoardUser.Visible = True
                Dim FG As Label = CType(e.Item.FindControl("FG"), Label)
                FG.Visible = True
            End If


        End If

    End Sub

    '删除版块
    Sub Del()
        '获取修改ID
        Dim BoardID As Integer = CType(Request.QueryString("BoardID"), Integer)
        ' Read through Request, so a form or cookie value is also accepted; a non-numeric value
        ' makes CType throw.
        Dim ParentID As Integer = CType(Request("ParentID"), Integer)

        ' A result of 1 means the board still has sub-boards, which sends the request down the
        ' error path.
        Dim Result As Integer = BBS.Admin_Board_Del(BoardID, ParentID)
        If Result = 1 Then
            BBS.ErrMsg = "该论坛含有下属论坛，请删除其下属论坛后再进行删除本论坛的操作"
            BBS.BBS_Error()
        End If
        ' With ParentID=4 this clears "SmallBoard_4", the cached sub-board list of the parent.
        BBS.Cache.DelCache("SmallBoard_" & Request("ParentID"))

        BBS.InsertLog("删除论坛")

        BBS.SuccMsg = "<li>论坛删除成功！！"
        BBS.BBS_Success()
    End Sub
End Class
End Namespace
