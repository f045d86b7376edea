Imports System.Web.UI.WebControls

Namespace Web
Public Class Admin_UserEdit
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared helper for this page: it renders the header on every request, reads and writes the
    ''' user records, takes the log entry, and shows error and success messages through its
    ''' ErrMsg/SuccMsg fields.
    ''' </summary>
    Public BBS As New Components.Admin_Publics
    ' Web 窗体设计器需要该调用。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents ClassID As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Requiredfieldvalidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Requiredfieldvalidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Sex As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents UserAction As System.Web.UI.WebControls.RadioButtonList
    ''' <summary>
    ''' Hidden field that carries the edited user's ID from the first load to the postback, where
    ''' Submit1_ServerClick passes it to the update.
    ''' </summary>
    Protected WithEvents UserID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents UserName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Password As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Question As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Answer As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents GradeName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Email As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents HomePage As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents OICQ As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents ICQ As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents MSN As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents HeadFile As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents HeadWidth As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents HeadHeight As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents City As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Sign As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents Birthday As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents RegistTime As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents LastLoginTime As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Remark As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Moneys As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Charm As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents TopicNum As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents PostNum As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents DigestNum As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents DeletedNum As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents Submit1 As System.Web.UI.HtmlControls.HtmlInputButton

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Form fields are filled only on the first request; on a postback this is skipped, so the
    ''' administrator's edits stay in the controls for Submit1_ServerClick to read.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Called before the IsPostBack check, so it runs on every request, including the save
        ' postback.
        BBS.Head()
        If Not IsPostBack Then
            Dim iCount As Integer
            ' The HttpRequest indexer looks in the query string, form, cookies and server
            ' variables in turn, and returns Nothing if UserID appears in none of them.
            Dim sUserID As String = Request("UserID")
            Dim Rs() As DataRow

            Rs = BBS.Admin_UserEdit_ShowUser(sUserID)
            ' Every step after this block reads Rs(0), so it relies on the lookup having returned
            ' at least one row.
            If Rs.Length = 0 Then
                BBS.ErrMsg = "找不到用户或已被删除。"
                BBS.BBS_Error()
            End If

            ' Column 1 of each class row is the display text and column 0 the value, and the class
            ' whose ID matches the user's ClassID is preselected.
            Dim Rs2() As DataRow = BBS.Admin_UserClass_Get.Select()
            For iCount = 0 To Rs2.Length - 1
                ClassID.Items.Add(New ListItem(Rs2(iCount).Item(1), Rs2(iCount).Item(0)))
                ' Items(iCount) is the item just added only while the list held no items before
                ' this loop.
                If Rs2(iCount).Item(0) = Rs(0)("ClassID") Then ClassID.Items(iCount).Selected = True
            Next

            UserID.Value = sUserID
            ' IIf evaluates both branches, which is harmless here because reading a null column
            ' returns DBNull rather than failing; a null UserName becomes "" in the box.
            UserName.Value = IIf(IsDBNull(Rs(0)("UserName")), "", Rs(0)("UserName"))
            Question.Value = IIf(IsDBNull(Rs(0)("Question")), "", Rs(0)("Question"))
            ' Only the exact value "男" selects the first option; any other string selects the
            ' second.
            If Rs(0)("Sex") = "男" Then
                Sex.Items(0).Selected = True
            Else
                Sex.Items(1).Selected = True
            End If

            GradeName.Value = IIf(IsDBNull(Rs(0)("GradeName")), "", Rs(0)("GradeName"))
            Email.Value = IIf(IsDBNull(Rs(0)("Email")), "", Rs(0)("Email"))
            HomePage.Value = IIf(IsDBNull(Rs(0)("HomePage")), "", Rs(0)("HomePage"))
            City.Value = IIf(IsDBNull(Rs(0)("City")), "", Rs(0)("City"))
            OICQ.Value = IIf(IsDBNull(Rs(0)("OICQ")), "", Rs(0)("OICQ"))
            ICQ.Value = IIf(IsDBNull(Rs(0)("ICQ")), "", Rs(0)("ICQ"))
            MSN.Value = IIf(IsDBNull(Rs(0)("MSN")), "", Rs(0)("MSN"))
            HeadFile.Value = IIf(IsDBNull(Rs(0)("HeadFile")), "", Rs(0)("HeadFile"))
            HeadWidth.Value = IIf(IsDBNull(Rs(0)("HeadWidth")), "", Rs(0)("HeadWidth"))
            HeadHeight.Value = IIf(IsDBNull(Rs(0)("HeadHeight")), "", Rs(0)("HeadHeight"))
            Sign.Value = IIf(IsDBNull(Rs(0)("Sign")), "", Rs(0)("Sign"))
            Birthday.Value = IIf(IsDBNull(Rs(0)("Birthday")), "", Rs(0)("Birthday"))
            RegistTime.Value = IIf(IsDBNull(Rs(0)("RegistTime")), "", Rs(0)("RegistTime"))
            LastLoginTime.Value = Rs(0)("LastLoginTime")
            Remark.Value = IIf(IsDBNull(Rs(0)("Remark")), "", Rs(0)("Remark"))
            Moneys.Value = IIf(IsDBNull(Rs(0)("Moneys")), "", Rs(0)("Moneys"))
            Charm.Value = IIf(IsDBNull(Rs(0)("Charm")), "", Rs(0)("Charm"))
            TopicNum.Value = IIf(IsDBNull(Rs(0)("TopicNum")), "", Rs(0)("TopicNum"))
            PostNum.Value = IIf(IsDBNull(Rs(0)("PostNum")), "", Rs(0)("PostNum"))
            DigestNum.Value = IIf(IsDBNull(Rs(0)("DigestNum")), "", Rs(0)("DigestNum"))
            DeletedNum.Value = IIf(IsDBNull(Rs(0)("DeletedNum")), "", Rs(0)("DeletedNum"))

            ' Stored status 0, 1 and 3 map to options 0, 1 and 2, so the radio list has no entry
            ' for 2; a user with status 2, or any other unlisted value, gets no option selected.
            Select Case Rs(0)("UserStatus")
                Case 0
                    UserAction.Items(0).Selected = True
                Case 1
                    UserAction.Items(1).Selected = True
                Case 3
                    UserAction.Items(2).Selected = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Saves the whole form in one update call, writes a log entry, then shows the success message.
    ''' </summary>
    Private Sub Submit1_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Submit1.ServerClick
        ' IsValid reflects the page's validators, so a failed required field ends the handler
        ' before anything is hashed or saved.
        If Not IsValid Then Exit Sub
        ' These 0/1 flags tell the update whether to replace the stored password and answer; an
        ' empty box means keep the current value.
        Dim IsChangePassword As Integer = 0
        Dim IsChangeAnswer As Integer = 0

        Dim NewPassword As String = ""
        Dim NewAnswer As String = ""
        Dim md5 As New Model.MD5
        md5.Length = 32

        ' For example, if Password is left empty and Answer is "abc", NewPassword stays "" with
        ' flag 0, while NewAnswer becomes the hash of "abc" with flag 1.
        If Password.Value <> "" Then
            NewPassword = md5.HEXMD5(Password.Value)
            IsChangePassword = 1
        End If

        If Answer.Value <> "" Then
            NewAnswer = md5.HEXMD5(Answer.Value)
            IsChangeAnswer = 1
        End If

        ' All other fields are passed as the raw text from the form. Charm comes before Moneys
        ' here, and the answer flag comes before the password flag, so any change to this call
        ' must keep that order.
        BBS.Admin_UserEdit_Update(UserID.Value, UserName.Value, NewPassword, NewAnswer, ClassID.SelectedValue, Question.Value, Sex.SelectedValue, Email.Value, HomePage.Value, OICQ.Value, ICQ.Value, MSN.Value, HeadFile.Value, HeadWidth.Value, HeadHeight.Value, City.Value, Sign.Value, Birthday.Value, RegistTime.Value, LastLoginTime.Value, Remark.Value, Charm.Value, Moneys.Value, TopicNum.Value, PostNum.Value, DigestNum.Value, DeletedNum.Value, UserAction.SelectedValue, IsChangeAnswer, IsChangePassword)
        ' The log text uses the submitted UserName, so a renamed user is logged under the new
        ' name.
        BBS.InsertLog("用户信息修改成功。其用户名为：" + UserName.Value)

        BBS.SuccMsg = "用户信息修改成功。"
        BBS.BBS_Success()

    End Sub
End Class
End Namespace
