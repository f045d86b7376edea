' Admin page for forum templates. On first load it reads the default template ID from SysConfig,
' handles a delete request from the query string, binds every Template row to a repeater and fills
' four drop-down lists from the same rows. Each of the four buttons runs one statement against
' Template or SysConfig and reports through BBS: create a copy of the default template, copy one
' template's columns over another's, rename a template, or set the default. MainTemplateID is the
' shared state: it must be loaded before Del and DataBind use it, and it is not kept across
' postbacks.
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.UI.WebControls
Namespace Admin

Public Class Admin_Template
    Inherits System.Web.UI.Page
    Public BBS As New Components.Admin_Publics
    ''' <summary>
    ''' Set only on the first, non-postback load and in ReloadTemplate; on a postback it keeps its
    ''' Integer default of zero.
    ''' </summary>
    Private MainTemplateID As Integer
    Private db As New ObvoTor.Forum.Data.SqlDatabase

    Protected WithEvents TemplateInfo As System.Web.UI.WebControls.Repeater
    Protected WithEvents Submit1 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents OldID As System.Web.UI.WebControls.DropDownList
    Protected WithEvents NewID As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Edit_ID As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Submit4 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents Default_ID As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Edit_TemplateName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents New_TemplateName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents New_DefID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents Submit2 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents Submit3 As System.Web.UI.HtmlControls.HtmlInputButton

#Region "Web 窗体设计器生成的代码 "
    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        BBS.Head(17)
        If IsPostBack = False Then
            ' Loaded before Del and before DataBind, because both compare row IDs against it.
            MainTemplateID = db.ExecuteScalar("Select Top 1 MainTemplateID From SysConfig")
            If Request("Action") = "Del" Then Call Del()
            Dim dt As DataTable
            dt = db.ExecuteTable("Select ID,TemplateName from Template")
            ' This hidden field carries the default template ID into the postback, where Submit1
            ' uses it as the row to copy from.
            New_DefID.Value = MainTemplateID
            TemplateInfo.DataSource = dt.DefaultView
            TemplateInfo.DataBind()
            Dim I As Integer
            For I = 0 To dt.Select().Length - 1
                OldID.Items.Add(New ListItem(dt.Rows(I).Item(1), dt.Rows(I).Item(0)))
                NewID.Items.Add(New ListItem(dt.Rows(I).Item(1), dt.Rows(I).Item(0)))
                Edit_ID.Items.Add(New ListItem(dt.Rows(I).Item(1), dt.Rows(I).Item(0)))
                Default_ID.Items.Add(New ListItem(dt.Rows(I).Item(1), dt.Rows(I).Item(0)))
                ' Preselects the default template in all four lists; if no row matches, each list
                ' shows its first item.
                If dt.Rows(I).Item(0) = MainTemplateID Then
                    OldID.Items(I).Selected = True
                    NewID.Items(I).Selected = True
                    Edit_ID.Items(I).Selected = True
                    Default_ID.Items(I).Selected = True
                End If
            Next
        End If
    End Sub

    Private Sub Del()
        ' CDbl throws on a missing or non-numeric ID; otherwise the requested ID is checked
        ' against the current default.
        If MainTemplateID = CDbl(Request("ID")) Then
            BBS.ErrMsg = "此模版是正在使用中，将其他模版设为默认时方能删除！"
            BBS.BBS_Error()
        End If
        db.ExecuteUpdate("Delete From Template Where ID=" & CDbl(Request("ID")))
        BBS.InsertLog("成功删除模版！")
        BBS.SuccMsg = "成功删除模版！"
        BBS.BBS_Success()
    End Sub

    Private Sub TemplateInfo_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles TemplateInfo.ItemCreated
        ' Only data rows are handled; header, footer and separator items pass through unchanged.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim drv As DataRowView = CType(e.Item.DataItem, DataRowView)
            ' DataItem is set only while DataBind runs, so for items rebuilt from view state this
            ' is Nothing and the labels and links keep their saved values.
            If Not drv Is Nothing Then
                Dim NameLabel As Label = CType(e.Item.FindControl("TemplateName"), Label)
                NameLabel.Text = CType(drv("TemplateName"), String)
                Dim [Default] As Label = CType(e.Item.FindControl("DefaultUse"), Label)
                Dim DelLink As HyperLink = CType(e.Item.FindControl("DelLink"), HyperLink)

                ' The default template gets a red check mark and a delete link whose click script
                ' only shows an alert and cancels navigation. Other templates get a cross and a
                ' confirmation prompt.
                If drv("ID") = MainTemplateID Then
                    [Default].Text = "√"
                    [Default].ForeColor = Color.Red
                    DelLink.Attributes.Add("onclick", "alert('此模版是正在使用中，将其他模版设为默认时方能删除！');return false;")
                Else
                    [Default].Text = "×"
                    DelLink.Attributes.Add("onclick", "return confirm('您是否确定删除这条记录');")
                End If

                [Default].Font.Bold = True
                Dim EditLink As HyperLink = CType(e.Item.FindControl("EditLink"), HyperLink)

                EditLink.NavigateUrl = "Admin_Template_PageList.aspx?ID=" & drv("ID")
                ' Deletion is a GET request back to this page, which Page_Load sends to Del.
                DelLink.NavigateUrl = "Admin_Template.aspx?Action=Del&ID=" & drv("ID")
            End If
        End If
    End Sub

    Private Sub Submit1_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit1.ServerClick
        If New_TemplateName.Value = "" Then
            BBS.ErrMsg = "请输入模板名称。"
            BBS.BBS_Error()
        End If
        Dim i As Integer
        Dim strColumns As String = "TemplateName"
        Dim strValues As String = "'" & Replace(New_TemplateName.Value, "'", "''") & "'"
        Dim SQL As String
        Dim Tmp_Rs As DataTable
        ' The source row is the template whose ID is in New_DefID, which held the default template
        ' ID when the page was first loaded.
        Tmp_Rs = db.ExecuteTable("Select * From Template Where ID=" & CInt(New_DefID.Value))
        ' Only columns from position 2 onward are copied; the name comes from the form instead.
        ' For columns ID, TemplateName, Css, Head this builds "TemplateName,[Css],[Head]" and
        ' "'name','css','head'", with single quotes doubled.
        For i = 2 To Tmp_Rs.Columns.Count - 1
            strColumns = strColumns & ",[" & Tmp_Rs.Columns(i).ColumnName & "]"
            strValues = strValues & ",'" & Replace(Tmp_Rs.Rows(0).Item(i), "'", "''") & "'"
        Next
        SQL = "insert into Template(" & strColumns & ") values(" & strValues & ")"
        db.ExecuteUpdate(SQL)
        BBS.InsertLog("新模板创建成功!")
        BBS.SuccMsg = "新模板创建成功!"
        BBS.BBS_Success()
    End Sub

    Private Sub Submit2_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit2.ServerClick
        If OldID.SelectedValue = NewID.SelectedValue Then
            BBS.ErrMsg = "<BR><li>目标模板和源模板不能相同。"
            BBS.BBS_Error()
        End If
        Dim i As Integer
        Dim Tmp_Str As String
        Dim Tmp_Rs As DataTable = db.ExecuteTable("Select * From Template Where ID=" & CInt(OldID.SelectedValue))
        ' Builds a SET list from the source's columns, starting at position 2. With columns A and
        ' B the result is "[A]= 'a',[B]= 'b'": a comma follows every column except the last. The
        ' target keeps its own first two columns.
        For i = 2 To Tmp_Rs.Columns.Count - 1
            Tmp_Str = Tmp_Str & "[" & Tmp_Rs.Columns(i).ColumnName & "]= '" & Replace(Tmp_Rs.Rows(0).Item(i), "'", "''") & "'"
            If i < Tmp_Rs.Columns.Count - 1 Then Tmp_Str = Tmp_Str & ","
        Next
        db.ExecuteUpdate("Update Template Set " & Tmp_Str & " where ID=" & CInt(NewID.SelectedValue))
        BBS.InsertLog("模板克隆成功！")
        BBS.SuccMsg = "模板克隆成功！"
        BBS.BBS_Success()
    End Sub

    Private Sub Submit4_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit4.ServerClick
        If Edit_TemplateName.Value = "" Then
            BBS.ErrMsg = "修改名称请输入新的模板名称。"
            BBS.BBS_Error()
        End If
        db.ExecuteUpdate("Update Template Set TemplateName='" & Replace(Edit_TemplateName.Value, "'", "''") & "' Where ID=" & CInt(Edit_ID.SelectedValue))
        BBS.InsertLog("模板名修改成功!")
        BBS.SuccMsg = "模板名修改成功!"
        BBS.BBS_Success()
    End Sub

    Private Sub Submit3_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit3.ServerClick
        ' The update has no WHERE clause, so every SysConfig row gets the new ID.
        db.ExecuteUpdate("Update SysConfig Set MainTemplateID=" & CInt(Default_ID.SelectedValue))
        ReloadTemplate()
        BBS.SuccMsg = "成功设置模认模版,请更新本站缓存才能生效。"
        BBS.BBS_Success()
    End Sub

    Private Sub ReloadTemplate()
        Dim BBSCache As New Model.VBCache
        Dim Rs As DataTable
        ' Re-reads the default so that MainTemplateID matches the value just written.
        MainTemplateID = db.ExecuteScalar("Select Top 1 MainTemplateID From SysConfig")
        Dim TmpStr As String
        Rs = db.ExecuteTable("Select * From Template Where ID=" & MainTemplateID)
        Dim I As Integer
        ' Discards every Application entry for all users, not only template data.
        Application.RemoveAll()

    End Sub
End Class
End Namespace
