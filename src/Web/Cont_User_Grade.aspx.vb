Imports System
Imports System.Data
Imports System.Data.SQLClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ObvoTor.Forum.Components
Imports ObvoTor.Forum.Model

Namespace Web
''' <summary>
''' Admin page for managing forum user grades, where each grade has a name, a level number, a
''' picture, a minimum post count and a user group ID. Page_Load calls BBS.Head(10) and then
''' branches on the Action request value. "Add" fills the group dropdown used by the add form, which
''' Submit1_ServerClick handles. "Update" applies the batch edits posted from the table that
''' UserGradeInfo renders, and "Del" removes one grade. UpdateUserGrade depends on UserGradeInfo's
''' field naming: the hidden GradeID fields and the inputs suffixed with the row index must stay in
''' the same order. Every handler reports its outcome through BBS by setting ErrMsg or SuccMsg and
''' then calling BBS_Error or BBS_Success.
''' </summary>
Public Class Admin_UserGrade 
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared helper for all handlers; it supplies data access, logging and message display.
    ''' </summary>
    Public BBS As New Admin_Publics



#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Requiredfieldvalidator1 As RequiredFieldValidator
    Protected WithEvents Requiredfieldvalidator2 As RequiredFieldValidator
    Protected WithEvents Requiredfieldvalidator3 As RequiredFieldValidator
    Protected WithEvents Requiredfieldvalidator4 As RequiredFieldValidator

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '此调用是 Web 窗体设计器所必需的。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Action may come from the query string or the form, since Request searches both; any other
    ''' value, or none, runs no branch after the header call.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Action As String
        Dim i As Integer

        Dim Rows() As DataRow

        BBS.Head(10)

        Action = Request("Action")

        Select Case Action
            Case "Add"
                ' Select() with no filter returns every row; each becomes a ListItem showing
                ' ClassName, and its ClassID value is later converted to Integer on submit.
                Rows = BBS.Admin_UserClass_Get.Select()
                For i = 0 To Rows.Length - 1
                    ClassID.Items.Add(New ListItem(CStr(Rows(i)("ClassName")), CStr(Rows(i)("ClassID"))))
                Next

            Case "Update"
                UpdateUserGrade()
            Case "Del"
                Del()

        End Select

    End Sub


    Protected WithEvents Submit1 As System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents ClassID As DropDownList

    Protected WithEvents GradeName As HtmlInputText

    Protected WithEvents GradeNum As HtmlInputText

    Protected WithEvents GradePic As HtmlInputText
    Private Sub Submit1_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit1.ServerClick
        ' IsValid is false when any of the page's validators fails, such as the
        ' RequiredFieldValidator fields.
        If Not IsValid Then Exit Sub
        Dim GradeID As Integer
        Dim Message As String
        Dim Error_Flag As Boolean = False

        ' The level number is checked with the model's Text.IsNumeric, while the post count uses
        ' VB's IsNumeric.
        If Not ObvoTor.Forum.Model.Text.IsNumeric(GradeNum.Value) Then
            Message = "<li>等级序号只能是数字。<br>"
            Error_Flag = True
        End If
        If Not IsNumeric(UserMinPostNum.Value) Then
            Message = "<li>新的等级文章数只能是数字"
            Error_Flag = True
        End If

        If Error_Flag = True Then
            BBS.ErrMsg = Message
            BBS.BBS_Error()
        End If

        ' The inputs are converted to Integer here, and a positive return value is treated as
        ' meaning the grade name already exists.
        GradeID = BBS.Admin_UserGrade_Add(GradeName.Value, CType(GradeNum.Value, Integer), GradePic.Value, CType(UserMinPostNum.Value, Integer), CType(ClassID.SelectedValue, Integer))
        If GradeID > 0 Then
            BBS.ErrMsg = "该等级名称已经存在。"
            BBS.BBS_Error()
        End If

        BBS.InsertLog("用户等级添加成功！") '控制好日志
        BBS.SuccMsg = "用户等级添加成功！"
        BBS.BBS_Success()
    End Sub

    Private Sub Del()
        Dim GradeID As String

        GradeID = Request("GradeID")

        ' IDs below 4 are system default grades and are refused; for example, GradeID 3 gives the
        ' error and 4 goes on to deletion. A non-numeric GradeID makes CType throw
        ' InvalidCastException.
        If CType(GradeID, Integer) < 4 Then
            BBS.ErrMsg = "<BR><li>系统默认等级不能删除。"
            BBS.BBS_Error()
        End If

        BBS.Admin_UserGrade_Del(CType(GradeID, Integer))
        BBS.InsertLog("用户组删除成功！") '控制好日志
        BBS.SuccMsg = "用户组删除成功！"
        BBS.BBS_Success()
    End Sub

    '升级积分 
    Protected WithEvents UserMinPostNum As HtmlInputText

    Private Sub UpdateUserGrade()
        Dim ClassID As String
        Dim GradeID As String
        Dim GradeName As String
        Dim GradeNum As String
        Dim GradePic As String
        Dim UserMinPostNum As String
        Dim GradeIDs() As String
        Dim Rows() As DataRow

        Dim i As Integer
        ' Same-named hidden fields are posted as one comma-joined value, so removing spaces and
        ' splitting on commas turns "5, 6" into {"5","6"}. Index i then pairs GradeIDs(i) with
        ' GradeName0, GradeName1 and the other fields rendered by UserGradeInfo.
        GradeIDs = Split(Replace(Request.Form("GradeID"), " ", ""), ",")

        For i = 0 To GradeIDs.Length - 1
            GradeID = GradeIDs(i)
            ' Single quotes are removed from every posted text value before it is checked or
            ' saved.
            GradeName = Replace(Request.Form("GradeName" & CStr(i)), "'", "")
            GradeNum = Replace(Request.Form("GradeNum" & CStr(i)), "'", "")
            GradePic = Replace(Request.Form("GradePic" & CStr(i)), "'", "")
            UserMinPostNum = Replace(Request.Form("UserMinPostNum" & CStr(i)), "'", "")
            ClassID = Replace(Request.Form("ClassID" & CStr(i)), "'", "")

            ' A row with a non-numeric ID, level, post count or group, or with an empty name or
            ' picture, is skipped without a message, and the loop moves on to the next row.
            If IsNumeric(GradeID) And (GradeName <> "") And (GradePic <> "") And (IsNumeric(UserMinPostNum)) And (IsNumeric(ClassID)) And (IsNumeric(GradeNum)) Then
                BBS.Admin_UserGrade_Edit(CType(GradeID, Integer), GradeName, CType(GradeNum, Integer), GradePic, CType(UserMinPostNum, Integer), CType(ClassID, Integer))
            End If

        Next

        ' The success log and message are produced whenever the loop finishes, even if every row
        ' was skipped.
        BBS.InsertLog("批量更新用户组（等级）资料成功！") '控制好日志
        BBS.SuccMsg = "批量更新用户组（等级）资料成功！"
        BBS.BBS_Success()
    End Sub

    ''' <summary>
    ''' Builds the grade editing table as an HTML string from three templates, replacing each {$...}
    ''' token with values from the grade row.
    ''' </summary>
    Public Function UserGradeInfo() As String
        Dim Tmp As String
        Dim Tmp_All As String
        Dim Template_Top As String
        Dim Template_Each As String
        Dim Template_Foot As String
        Dim i As Integer
        Dim Rows() As DataRow


        Template_Top = "<br>"
        Template_Top &= vbTab & vbTab & "<table width='95%' border='0' cellspacing='1' cellpadding='3' class='tableBorder'><form  method='post' action='Admin_UserGrade.aspx?Action=Update'>"
        Template_Top &= vbTab & vbTab & "<tr>"
        Template_Top &= vbTab & vbTab & vbTab & "<th height='23' colspan='7' align='left'>"
        Template_Top &= vbTab & vbTab & vbTab & vbTab & "&nbsp;用户等级管理</th>"
        Template_Top &= vbTab & vbTab & "</tr>"
        Template_Top &= vbTab & vbTab & vbTab & "<tr align='left'>"
        Template_Top &= vbTab & vbTab & vbTab & vbTab & "<td height='23' colspan='7' class='Forumrow'>小提示：点击权限您可以分别设定每个注册用户组(等级)分别拥有不同的论坛权限"
        Template_Top &= vbTab & vbTab & vbTab & vbTab & "</td>"
        Template_Top &= vbTab & vbTab & vbTab & "</tr>"
        Template_Top &= vbTab & vbTab & vbTab & "<tr>"
        Template_Top &= vbTab & vbTab & vbTab & vbTab & "<td height='23' class='bodytitle'><b>等级名称</b></td>"
        Template_Top &= vbTab & vbTab & vbTab & vbTab & "<td class='bodytitle' width='7%'><b>等级</b></td>"
        Template_Top &= vbTab & vbTab & vbTab & vbTab & "<td class='bodytitle' width='35%'><b>等级图片</b></td>"
        Template_Top &= vbTab & vbTab & vbTab & vbTab & "<td class='bodytitle' width='13%'><b>最少发贴数</b></td>"
        Template_Top &= vbTab & vbTab & vbTab & vbTab & "<td class='bodytitle' width='12%'><b>用户组ID</b></td>"
        Template_Top &= vbTab & vbTab & vbTab & vbTab & "<td class='bodytitle' width='9%'><b>用户数</b></td>"
        Template_Top &= vbTab & vbTab & vbTab & vbTab & "<td class='bodytitle' width='6%'>操作</td>"
        Template_Top &= vbTab & vbTab & vbTab & "</tr>"

        Template_Each = vbTab & vbTab & "<tr align='left'>"
        ' The hidden GradeID field comes before the row's inputs. Each input name ends with {$i},
        ' the row index, which is the pairing that UpdateUserGrade reads back.
        Template_Each &= vbTab & vbTab & vbTab & "<td height='23' class='Forumrow'><INPUT TYPE='hidden' name='GradeID' value='{$GradeID}'><input name='GradeName{$i}' type='text' size='13' value='{$GradeName}'></td>"
        Template_Each &= vbTab & vbTab & vbTab & "<td height='23' class='Forumrow'><input name='GradeNum{$i}' type='text' size='3'value='{$GradeNum}'></td>"
        Template_Each &= vbTab & vbTab & vbTab & vbTab & "<td height='23' class='Forumrow'><input name='GradePic{$i}' type='text' size='12'value='{$GradePic}'><img src='../Images/Level/{$GradePic}'></td>"
        Template_Each &= vbTab & vbTab & vbTab & vbTab & "<td height='23' class='Forumrow'><input name='UserMinPostNum{$i}' type='text' size='8' value='{$UserMinPostNum}'></td>"
        Template_Each &= vbTab & vbTab & vbTab & vbTab & "<td height='23' class='Forumrow'><input name='ClassID{$i}' type='text' size='5'value='{$ClassID}'></td>"
        Template_Each &= vbTab & vbTab & vbTab & vbTab & "<td class='Forumrow'>{$UserCount}</td>"
        Template_Each &= vbTab & vbTab & vbTab & vbTab & "<td height='23' class='Forumrow'><a href=Admin_UserGrade.aspx?Action=Del&GradeID={$GradeID}>删除</a></td>"
        Template_Each &= vbTab & vbTab & vbTab & "</tr>"

        Template_Foot = vbTab & vbTab & "<tr align='left'>"
        Template_Foot &= vbTab & vbTab & vbTab & "<td height='23' colspan='7' class='forumrowHighlight' align='center'><input type='submit' name='Submit' value='修改'  ID='Submit2'></td>"
        Template_Foot &= vbTab & vbTab & "</tr></form>"
        Template_Foot &= vbTab & vbTab & "</table><br>"

        ' Columns are read by position: 0 ID, 1 name, 2 level, 3 picture, 4 minimum posts and 5
        ' group ID. Only the name and picture are HTML-encoded.
        Rows = BBS.Admin_UserGrade_Get()
        For i = 0 To Rows.Length - 1

            Tmp = Replace(Template_Each, "{$GradeID}", CStr(Rows(i)(0)))
            Tmp = Replace(Tmp, "{$GradeName}", Server.HtmlEncode(CStr(Rows(i)(1))))
            Tmp = Replace(Tmp, "{$GradeNum}", CStr(Rows(i)(2)))
            Tmp = Replace(Tmp, "{$GradePic}", Server.HtmlEncode(CStr(Rows(i)(3))))
            Tmp = Replace(Tmp, "{$UserMinPostNum}", CStr(Rows(i)(4)))
            Tmp = Replace(Tmp, "{$ClassID}", CStr(Rows(i)(5)))
            ' Each row makes its own user-count call, keyed by the grade ID in column 0.
            Tmp = Replace(Tmp, "{$UserCount}", CStr(BBS.Admin_UserGrade_GetUserCount(CType(Rows(i)(0), Integer))))
            ' For example, the first row gets input names GradeName0 and GradeNum0, and the second
            ' row gets GradeName1 and GradeNum1.
            Tmp = Replace(Tmp, "{$i}", CStr(i))
            Tmp_All &= Tmp
        Next

        ' When there are no grade rows, Tmp_All stays Nothing, which VB concatenates as empty, so
        ' the header and footer are still returned.
        Return Template_Top & Tmp_All & Template_Foot
    End Function

End Class
End Namespace
